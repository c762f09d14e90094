' Sorts a list, an array, or a pair of key and value arrays with the caller's comparer, splitting
' large inputs across two threads. Each overload starts two threads that copy the first and second
' half of the input into new arrays and sort them with Array.Sort. The calling thread waits for
' both threads, then merges the halves back into the caller's storage. Inputs of 512 items or
' fewer, or machines with two or fewer processors, are sorted directly on the calling thread.
' Exceptions from that direct sort are swallowed.
Imports System.Threading

#Region "MusicBee Plugin"
Class Parallel

	''' <summary>
	''' Inputs with this many items or fewer take the single-threaded path in every overload.
	''' </summary>
	Private Const MinimumValuesForParallelSort As Integer = 512

	''' <summary>
	''' Sorts the list in place. After the merge, the list holds the same items in comparer order.
	''' </summary>
	Public Overloads Shared Sub Sort(Of T)(ByVal values As List(Of T), ByVal comparer As System.Collections.Generic.IComparer(Of T))
		If values.Count > MinimumValuesForParallelSort AndAlso Environment.ProcessorCount > 2 Then
			Dim halves(1)() As T

			Dim threads(1) As Thread
			' Both threads run this delegate. The integer passed to Start selects the half, so
			' each thread allocates, fills and sorts only its own slot of halves.
			Dim sortHalf As New ParameterizedThreadStart(Sub(parameters As Object)
															 Try
																 Dim index As Integer = CInt(parameters)
																 If index = 0 Then
																	 ' For 1001 items, the first half gets 1001 \ 2 = 500
																	 ' items at indices 0 to 499. The second half gets
																	 ' the remaining 501 items, starting at index 500.
																	 halves(0) = New T(values.Count \ 2 - 1) {}
																	 values.CopyTo(0, halves(0), 0, halves(0).Length)
																 Else
																	 halves(1) = New T(values.Count - values.Count \ 2 - 1) {}
																	 values.CopyTo(values.Count \ 2, halves(1), 0, halves(1).Length)
																 End If
																 System.Array.Sort(halves(index), comparer)
															 Catch
															 End Try
														 End Sub)

			threads(0) = New Thread(sortHalf)
			threads(1) = New Thread(sortHalf)
			Try
				threads(0).Start(0)
				threads(1).Start(1)
				' Both joins must finish before the merge, because the merge reads both sorted
				' halves.
				threads(0).Join()
				threads(1).Join()
			Catch
				Try : threads(0).Abort() : Catch : End Try
				Try : threads(1).Abort() : Catch : End Try
			End Try

			' i and j point at the next unmerged item of each half, and k is the next slot to
			' write. On a tie the first half wins, so equal items from the earlier half stay ahead
			' of equal items from the later half.
			Dim i As Integer = 0
			Dim j As Integer = 0
			For k As Integer = 0 To values.Count - 1
				If comparer.Compare(halves(0)(i), halves(1)(j)) <= 0 Then
					values(k) = halves(0)(i)
					i += 1
					If i = halves(0).Length Then
						'halves(1) is the rest
						k += 1
						' Copies the rest of the other half from the last item backward. For
						' example, with 1001 items and the first half used up at k = 700, items j
						' to j + 300 fill slots 700 to 1000.
						For offset As Integer = values.Count - 1 - k To 0 Step -1
							values(k + offset) = halves(1)(j + offset)
						Next
						' Every slot is now filled, so the method returns without finishing the
						' loop.
						Return
					End If
				Else
					values(k) = halves(1)(j)
					j += 1
					If j = halves(1).Length Then
						'halves(0) is the rest
						k += 1
						For offset As Integer = values.Count - 1 - k To 0 Step -1
							values(k + offset) = halves(0)(i + offset)
						Next
						Return
					End If
				End If
			Next
		Else
			Try
				values.Sort(comparer)
			Catch
			End Try
		End If
	End Sub

	''' <summary>
	''' Same scheme as the list overload, but the merged result is written into the array in place.
	''' </summary>
	Public Overloads Shared Sub Sort(Of T)(ByVal values() As T, ByVal comparer As System.Collections.Generic.IComparer(Of T))
		If values.Length > MinimumValuesForParallelSort AndAlso Environment.ProcessorCount > 2 Then
			Dim halves(1)() As T

			Dim threads(1) As Thread
			Dim sortHalf As New ParameterizedThreadStart(Sub(parameters As Object)
															 Try
																 Dim index As Integer = CInt(parameters)
																 If index = 0 Then
																	 halves(0) = New T(values.Length \ 2 - 1) {}
																	 System.Array.Copy(values, 0, halves(0), 0, halves(0).Length)
																 Else
																	 halves(1) = New T(values.Length - values.Length \ 2 - 1) {}
																	 System.Array.Copy(values, values.Length \ 2, halves(1), 0, halves(1).Length)
																 End If
																 System.Array.Sort(halves(index), comparer)
															 Catch
															 End Try
														 End Sub)

			threads(0) = New Thread(sortHalf)
			threads(1) = New Thread(sortHalf)
			Try
				threads(0).Start(0)
				threads(1).Start(1)
				threads(0).Join()
				threads(1).Join()
			Catch
				Try : threads(0).Abort() : Catch : End Try
				Try : threads(1).Abort() : Catch : End Try
			End Try

			Dim i As Integer = 0
			Dim j As Integer = 0
			For k As Integer = 0 To values.Length - 1
				If comparer.Compare(halves(0)(i), halves(1)(j)) <= 0 Then
					values(k) = halves(0)(i)
					i += 1
					If i = halves(0).Length Then
						'halves(1) is the rest
						System.Array.Copy(halves(1), j, values, k + 1, values.Length - k - 1)
						Return
					End If
				Else
					values(k) = halves(1)(j)
					j += 1
					If j = halves(1).Length Then
						'halves(0) is the rest
						System.Array.Copy(halves(0), i, values, k + 1, values.Length - k - 1)
						Return
					End If
				End If
			Next
		Else
			Try
				System.Array.Sort(values, comparer)
			Catch
			End Try
		End If
	End Sub

	''' <summary>
	''' Sorts keys and values together by key. Each thread calls Array.Sort on its key half together
	''' with its value half, so each value moves with its key.
	''' </summary>
	Public Overloads Shared Sub Sort(Of T)(ByVal keys() As T, ByVal values() As T, ByVal comparer As System.Collections.Generic.IComparer(Of T))
		If values.Length > MinimumValuesForParallelSort AndAlso Environment.ProcessorCount > 2 Then
			Dim keyHalves(1)() As T
			Dim valueHalves(1)() As T

			Dim threads(1) As Thread
			Dim sortHalf As New ParameterizedThreadStart(Sub(parameters As Object)
															 Try
																 Dim index As Integer = CInt(parameters)
																 If index = 0 Then
																	 keyHalves(0) = New T(keys.Length \ 2 - 1) {}
																	 System.Array.Copy(keys, 0, keyHalves(0), 0, keyHalves(0).Length)
																	 valueHalves(0) = New T(values.Length \ 2 - 1) {}
																	 System.Array.Copy(values, 0, valueHalves(0), 0, valueHalves(0).Length)
																 Else
																	 keyHalves(1) = New T(keys.Length - keys.Length \ 2 - 1) {}
																	 System.Array.Copy(keys, keys.Length \ 2, keyHalves(1), 0, keyHalves(1).Length)
																	 valueHalves(1) = New T(values.Length - values.Length \ 2 - 1) {}
																	 System.Array.Copy(values, values.Length \ 2, valueHalves(1), 0, valueHalves(1).Length)
																 End If
																 System.Array.Sort(keyHalves(index), valueHalves(index), comparer)
															 Catch
															 End Try
														 End Sub)

			threads(0) = New Thread(sortHalf)
			threads(1) = New Thread(sortHalf)
			Try
				threads(0).Start(0)
				threads(1).Start(1)
				threads(0).Join()
				threads(1).Join()
			Catch
				Try : threads(0).Abort() : Catch : End Try
				Try : threads(1).Abort() : Catch : End Try
			End Try

			Dim i As Integer = 0
			Dim j As Integer = 0
			' The merge compares only keys. It copies the value at the same index, which keeps
			' each key paired with its value.
			For k As Integer = 0 To keys.Length - 1
				If comparer.Compare(keyHalves(0)(i), keyHalves(1)(j)) <= 0 Then
					keys(k) = keyHalves(0)(i)
					values(k) = valueHalves(0)(i)
					i += 1
					If i = keyHalves(0).Length Then
						'the second halves are the rest
						System.Array.Copy(keyHalves(1), j, keys, k + 1, keys.Length - k - 1)
						System.Array.Copy(valueHalves(1), j, values, k + 1, values.Length - k - 1)
						Return
					End If
				Else
					keys(k) = keyHalves(1)(j)
					values(k) = valueHalves(1)(j)
					j += 1
					If j = keyHalves(1).Length Then
						'the first halves are the rest
						System.Array.Copy(keyHalves(0), i, keys, k + 1, keys.Length - k - 1)
						System.Array.Copy(valueHalves(0), i, values, k + 1, values.Length - k - 1)
						Return
					End If
				End If
			Next
		Else
			' On the small-input path, Array.Sort reorders values to match keys directly. Any
			' exception is discarded.
			Try : System.Array.Sort(keys, values, comparer) : Catch : End Try
		End If
	End Sub
End Class
#End Region
