' Sorts lists, arrays and parallel key/value arrays in place with a caller's comparer. Inputs of
' 512 items or fewer, or machines with two or fewer processors, use the framework sort on the
' calling thread. Larger inputs are split into two halves. Two threads copy and sort one half
' each, the caller waits for both, and then it merges the halves back into the original storage.
' Exceptions from sorting are caught and discarded, so callers see no error.
Imports System.Threading

Friend NotInheritable Class ParallelSort

#Region " Sort (item) "

#Region " Merge Sort "
    ''' <summary>
    ''' A Nothing list returns unchanged. The result is written back into Items itself.
    ''' </summary>
    Public Shared Sub SortList(Of T)(ByVal Items As List(Of T), ByVal Comparer As IComparer(Of T))
        If Items Is Nothing Then Exit Sub
        ' &H200 is 512. For example, 600 items on a four-processor machine take the threaded path,
        ' while 512 items, or any count on a two-processor machine, go to List.Sort.
        If Items.Count <= &H200 OrElse Environment.ProcessorCount <= 2 Then
            Try
                Items.Sort(Comparer)
            Catch
            End Try
        Else
            ' Subsets(0) gets the first Count \ 2 items and Subsets(1) gets the rest. For 601
            ' items that is 300 and 301.
            Dim Subsets(1)() As T
            Dim SortHalf As New ParameterizedThreadStart(
                Sub(state As Object)
                    Try
                        ' The start argument, 0 or 1, picks the half. Each thread allocates, fills
                        ' and sorts only its own slot of Subsets, so the two threads never write
                        ' the same array.
                        Dim half As Integer = CInt(state)
                        If half = 0 Then
                            Subsets(0) = New T(Items.Count \ 2 - 1) {}
                            Items.CopyTo(0, Subsets(0), 0, Subsets(0).Length)
                        Else
                            Subsets(1) = New T(Items.Count - Items.Count \ 2 - 1) {}
                            Items.CopyTo(Items.Count \ 2, Subsets(1), 0, Subsets(1).Length)
                        End If
                        Array.Sort(Subsets(half), Comparer)
                    Catch
                    End Try
                End Sub)
            ' Both threads run the same delegate and differ only in the argument passed to Start.
            ' Joining both before the merge ensures each half is fully sorted before it is read.
            Dim Parallels() As Thread = {New Thread(SortHalf), New Thread(SortHalf)}
            Try
                Parallels(0).Start(0)
                Parallels(1).Start(1)
                Parallels(0).Join()
                Parallels(1).Join()
            Catch
                ' Each Abort has its own Try, so a failure aborting the first thread still lets
                ' the second be aborted.
                Try
                    Parallels(0).Abort()
                Catch
                End Try
                Try
                    Parallels(1).Abort()
                Catch
                End Try
            End Try
            ' s0 and s1 point at the next unread item in each half, and c is the next write
            ' position in Items.
            Dim s0, s1, c As Integer
            s0 = 0
            s1 = 0
            For c = 0 To (Items.Count - 1)
                ' On ties the first-half item is taken, so equal items from the first half land
                ' before those from the second.
                If (Comparer.Compare(Subsets(0)(s0), Subsets(1)(s1)) <= 0) Then
                    Items(c) = Subsets(0)(s0)
                    s0 = (s0 + 1)
                    ' Once the first half runs out, every remaining position is filled from the
                    ' second half, starting at s1. For example, with 601 items, if s0 reaches 300
                    ' at c = 449 then s1 is 150; c becomes 450 and offsets 150 down to 0 copy
                    ' Subsets(1)(150 to 300) into Items(450 to 600).
                    If (s0 = Subsets(0).Length) Then
                        c = (c + 1)
                        For offset As Integer = (Items.Count - 1 - c) To 0 Step -1
                            Items((c + offset)) = Subsets(1)((s1 + offset))
                        Next offset
                        Exit Sub
                    End If
                Else
                    Items(c) = Subsets(1)(s1)
                    s1 = (s1 + 1)
                    ' Mirror of the case above: the second half is used up, so the rest of the
                    ' first half from s0 fills the tail.
                    If (s1 = Subsets(1).Length) Then
                        c = (c + 1)
                        For offset As Integer = (Items.Count - 1 - c) To 0 Step -1
                            Items((c + offset)) = Subsets(0)((s0 + offset))
                        Next offset
                        Exit Sub
                    End If
                End If
            Next c
        End If
    End Sub
#End Region

#Region " Quick Sort 1 array "
    ''' <summary>
    ''' Same split, thread and merge scheme as SortList, but on an array, so the leftover tail is
    ''' moved with one Array.Copy. A Nothing array returns unchanged.
    ''' </summary>
    Public Shared Sub SortArray(Of T)(ByVal Items() As T, ByVal Comparer As IComparer(Of T))
        If Items Is Nothing Then Exit Sub
        If Items.Length <= &H200 OrElse Environment.ProcessorCount <= 2 Then
            Try
                Array.Sort(Items, Comparer)
            Catch
            End Try
        Else
            Dim Subsets(1)() As T
            Dim SortHalf As New ParameterizedThreadStart(
                Sub(state As Object)
                    Try
                        Dim half As Integer = CInt(state)
                        If half = 0 Then
                            ' The first half holds Length \ 2 items and the second holds Length -
                            ' Length \ 2, so an odd extra item goes to the second half.
                            Subsets(0) = New T(Items.Length \ 2 - 1) {}
                            Array.Copy(Items, 0, Subsets(0), 0, Subsets(0).Length)
                        Else
                            Subsets(1) = New T(Items.Length - Items.Length \ 2 - 1) {}
                            Array.Copy(Items, Items.Length \ 2, Subsets(1), 0, Subsets(1).Length)
                        End If
                        Array.Sort(Subsets(half), Comparer)
                    Catch
                    End Try
                End Sub)
            Dim Parallels() As Thread = {New Thread(SortHalf), New Thread(SortHalf)}
            Try
                Parallels(0).Start(0)
                Parallels(1).Start(1)
                Parallels(0).Join()
                Parallels(1).Join()
            Catch
                Try
                    Parallels(0).Abort()
                Catch
                End Try
                Try
                    Parallels(1).Abort()
                Catch
                End Try
            End Try
            Dim s0, s1, c As Integer
            s0 = 0
            s1 = 0
            For c = 0 To (Items.Length - 1)
                If (Comparer.Compare(Subsets(0)(s0), Subsets(1)(s1)) <= 0) Then
                    Items(c) = Subsets(0)(s0)
                    s0 = (s0 + 1)
                    If (s0 = Subsets(0).Length) Then
                        ' The count Length - c - 1 equals the items left unread in Subsets(1).
                        ' That holds because the c + 1 items written so far are all of Subsets(0)
                        ' plus s1 items of Subsets(1).
                        Array.Copy(Subsets(1), s1, Items, c + 1, Items.Length - c - 1)
                        Exit Sub
                    End If
                Else
                    Items(c) = Subsets(1)(s1)
                    s1 = (s1 + 1)
                    If (s1 = Subsets(1).Length) Then
                        ' By the same count, Length - c - 1 is the number of Subsets(0) items left
                        ' from s0.
                        Array.Copy(Subsets(0), s0, Items, c + 1, Items.Length - c - 1)
                        Exit Sub
                    End If
                End If
            Next c
        End If
    End Sub
#End Region
#End Region

#Region " Sort (key + value) "
#Region " Quick Sort 2 arrays "
    ''' <summary>
    ''' Orders Keys by Comparer and moves each value with its key, so Values(i) stays paired with
    ''' Keys(i). The threshold test reads Values.Length, while the merge loop runs over Keys.Length.
    ''' </summary>
    Public Shared Sub SortPairs(Of TKey, TValue)(ByVal Keys() As TKey, ByVal Values() As TValue, ByVal Comparer As IComparer(Of TKey))
        If Values.Length <= &H200 OrElse Environment.ProcessorCount <= 2 Then
            Try
                Array.Sort(Keys, Values, Comparer)
            Catch
            End Try
        Else
            ' Each half keeps a key array and a value array of equal length, copied from the same
            ' range of the inputs.
            Dim Subkey(1)() As TKey, Subvalues(1)() As TValue
            Dim SortHalf As New ParameterizedThreadStart(
                Sub(state As Object)
                    Try
                        Dim half As Integer = CInt(state)
                        If half = 0 Then
                            Subkey(0) = New TKey(Keys.Length \ 2 - 1) {}
                            Array.Copy(Keys, 0, Subkey(0), 0, Subkey(0).Length)
                            Subvalues(0) = New TValue(Values.Length \ 2 - 1) {}
                            Array.Copy(Values, 0, Subvalues(0), 0, Subvalues(0).Length)
                        Else
                            Subkey(1) = New TKey(Keys.Length - Keys.Length \ 2 - 1) {}
                            Array.Copy(Keys, Keys.Length \ 2, Subkey(1), 0, Subkey(1).Length)
                            Subvalues(1) = New TValue(Values.Length - Values.Length \ 2 - 1) {}
                            Array.Copy(Values, Values.Length \ 2, Subvalues(1), 0, Subvalues(1).Length)
                        End If
                        ' Array.Sort with two arrays reorders the half's values in step with its
                        ' keys.
                        Array.Sort(Subkey(half), Subvalues(half), Comparer)
                    Catch
                    End Try
                End Sub)
            Dim Parallels() As Thread = {New Thread(SortHalf), New Thread(SortHalf)}
            Try
                Parallels(0).Start(0)
                Parallels(1).Start(1)
                Parallels(0).Join()
                Parallels(1).Join()
            Catch
                Try
                    Parallels(0).Abort()
                Catch
                End Try
                Try
                    Parallels(1).Abort()
                Catch
                End Try
            End Try
            Dim s0, s1, c As Integer
            s0 = 0
            s1 = 0
            For c = 0 To (Keys.Length - 1)
                ' Each merge step takes the key and the value from the same index of the same
                ' half, which keeps the pairs aligned.
                If (Comparer.Compare(Subkey(0)(s0), Subkey(1)(s1)) <= 0) Then
                    Keys(c) = Subkey(0)(s0)
                    Values(c) = Subvalues(0)(s0)
                    s0 = (s0 + 1)
                    If (s0 = Subkey(0).Length) Then
                        ' The leftover keys and values are copied from the same offset s1, so the
                        ' tails stay paired.
                        Array.Copy(Subkey(1), s1, Keys, c + 1, Keys.Length - c - 1)
                        Array.Copy(Subvalues(1), s1, Values, c + 1, Values.Length - c - 1)
                        Exit Sub
                    End If
                Else
                    Keys(c) = Subkey(1)(s1)
                    Values(c) = Subvalues(1)(s1)
                    s1 = (s1 + 1)
                    If (s1 = Subkey(1).Length) Then
                        ' Mirror case: the second half is used up, and keys and values from s0
                        ' onward in the first half fill the rest.
                        Array.Copy(Subkey(0), s0, Keys, c + 1, Keys.Length - c - 1)
                        Array.Copy(Subvalues(0), s0, Values, c + 1, Values.Length - c - 1)
                        Exit Sub
                    End If
                End If
            Next c
        End If
    End Sub
#End Region
#End Region

End Class
