' Edits a genre-to-category mapping as text lines with two colon-separated parts, parses them into
' _list and commits them as a case-insensitive dictionary. _isInitialOrder records which side of a
' line is the key. The two sort commands rewrite the text in key-first or value-first form and set
' that flag to match. OK runs the validation method, which reparses the text and shows parse and
' conflict errors in an extra text box. It hands the dictionary to ckn.ajvs only when there are no
' errors.
Imports System.Text

Partial Friend NotInheritable Class GenreMappingDialog
    Inherits DialogFormBase

    ''' <summary>
    ''' Parsed pairs, with the key as the genre and the value as the category, as the error text
    ''' names them; every CreateMappings call rebuilds the list.
    ''' </summary>
    Private ReadOnly _list As List(Of KeyValuePair(Of String, String))
    ''' <summary>
    ''' False means lines read "value: key" and True means "key: value"; it starts False, and each
    ''' sort sets it to the layout it writes.
    ''' </summary>
    Private _isInitialOrder As Boolean = False

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        TextArea.FocusControl()
    End Sub

    Protected Overrides Function __n65d06add8a1d88026296d23c() As Boolean
        Dim index As Integer
        Dim mappingErrors As List(Of String) = CreateMappings()
        Dim i As Integer
        Dim genreMap As Dictionary(Of String, String) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim sb As StringBuilder
        Dim result As Boolean
        ' Walking backwards lets RemoveAt drop exact duplicates without shifting entries still to
        ' be visited; the last line for a key is the one stored in the dictionary.
        For index = _list.Count - 1 To 0 Step -1
            Dim existing As String = Nothing
            If Not genreMap.TryGetValue(_list(index).Key, existing) Then
                genreMap.Add(_list(index).Key, _list(index).Value)
            ElseIf String.Compare(existing, _list(index).Value, StringComparison.OrdinalIgnoreCase) <> 0 Then
                mappingErrors.Add(String.Format(Localiser.GetText("gCat.msg.Gimtmcat", "Genre: '{0}' is mapped to multiple categories: '{1}' and '{2}'"), _list(index).Key, existing, _list(index).Value))
            Else
                _list.RemoveAt(index)
            End If
        Next

        ' Parse errors from CreateMappings come first, then conflicts; any error at all blocks the
        ' commit.
        If mappingErrors.Count > 0 Then
            sb = New StringBuilder(4096)
            For i = 0 To mappingErrors.Count - 1
                sb.Append(mappingErrors(i))
                sb.Append(Environment.NewLine)
            Next

            ' A height of zero marks the error box as not yet shown. It is sized for three lines
            ' (for example, LineHeight 13 gives 6 + 3 × 14 = 48) and placed over the bottom of the
            ' text area, which then shrinks by that height plus 5.
            If _errorsTextBox.Height = 0 Then
                _errorsTextBox.Height = 6 + 3 * (DisplayScale.LineHeight + 1)
                _errorsTextBox.TopEdge = TextArea.BottomEdge - _errorsTextBox.Height
                TextArea.Height -= (_errorsTextBox.Height + 5)
                _errorsTextBox.SetEnabled(True)
            End If

            _errorsTextBox.Text = sb.ToString()
            result = False
        Else
            _presenter.__n43e262f596e540e96b8832f5(False)
            ckn.ajvs(genreMap)
            result = True
        End If

        Return result
    End Function

    Private Sub _btnOK_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The dialog stays open when validation fails, so the errors remain visible.
        If __n65d06add8a1d88026296d23c() Then DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub _btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub TextArea_TextChanged(ByVal sender As Object, ByVal e As TrackChangedEventArgs)
        ' Any edit passes True to the presenter, while a successful commit passes False.
        _presenter.__n43e262f596e540e96b8832f5(True)
    End Sub

    Private Sub Sort_Name_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The text is reparsed so the sort uses the current edits; its errors are discarded, so
        ' malformed lines vanish from the rewritten text.
        CreateMappings()
        TextArea.ajyl(New TextBoxControl.CellEditHandler(AddressOf TextArea_TextChanged))
        SortMappingsByName()
        TextArea.ajyk(New TextBoxControl.CellEditHandler(AddressOf TextArea_TextChanged))
    End Sub

    Private Sub Sort_Value_Click(ByVal sender As Object, ByVal e As EventArgs)
        CreateMappings()
        TextArea.ajyl(New TextBoxControl.CellEditHandler(AddressOf TextArea_TextChanged))
        SortMappingsByValue()
        TextArea.ajyk(New TextBoxControl.CellEditHandler(AddressOf TextArea_TextChanged))
    End Sub

    Private Function CreateMappings() As List(Of String)
        ' Create mappings
        Dim fromIndex As Integer = If(_isInitialOrder, 0, 1)
        Dim toIndex As Integer = If(_isInitialOrder, 1, 0)
        _list.Clear()
        Dim mappingErrors As List(Of String) = New List(Of String)()
        Dim lineNo As Integer = 1
        ' Lines are split on Environment.NewLine only; blank lines are skipped but still advance
        ' lineNo, so reported numbers match the text.
        For Each mapping As String In TextArea.Text.Split(New String() {Environment.NewLine}, StringSplitOptions.None)
            If Not String.IsNullOrEmpty(mapping) Then
                Dim mappingComponents() As String = mapping.Split(":"c)
                If mappingComponents.Length = 2 Then
                    mappingComponents(0) = mappingComponents(0).Trim()
                    mappingComponents(1) = mappingComponents(1).Trim()
                    ' A line with an empty side after trimming, such as "Rock:", is dropped
                    ' without an error.
                    If mappingComponents(0).Length > 0 AndAlso mappingComponents(1).Length > 0 Then _list.Add(New KeyValuePair(Of String, String)(mappingComponents(fromIndex), mappingComponents(toIndex)))
                ElseIf mappingComponents.Length = 1 Then
                    mappingErrors.Add(lineNo & ": " & String.Format(Localiser.GetText("gCat.msg.Mf0imis", "Genre '{0}' has no mapping - "":"" is missing"), mappingComponents(0)))
                ElseIf (mappingComponents.Length > 2) Then
                    mappingErrors.Add(lineNo & ": " & String.Format(Localiser.GetText("gCat.msg.Mf0hmacp", "Mapping '{0}' has multiple "":"" and cannot be parsed"), mapping))
                End If

            End If

            lineNo += 1
        Next

        Return mappingErrors
    End Function

    Private Sub SortMappingsByName()
        ' Both comparers use culture-sensitive, case-sensitive String.Compare, unlike the
        ' case-insensitive matching used when committing.
        _list.Sort(New KeyThenValueComparer)
        _isInitialOrder = True
        Dim sb As StringBuilder = New StringBuilder(16834)
        For i As Integer = 0 To _list.Count - 1
            sb.Append(_list(i).Key)
            sb.Append(": ")
            sb.Append(_list(i).Value)
            sb.Append(Environment.NewLine)
        Next

        ' Each line ends with a newline, and the layout matches the _isInitialOrder value just
        ' set, so a later CreateMappings reads the pairs back the same way round.
        TextArea.Text = sb.ToString()
        TextArea.ajzt(0, 0)
    End Sub

    Private Sub SortMappingsByValue()
        _list.Sort(New ValueThenKeyComparer)
        _isInitialOrder = False
        Dim sb As StringBuilder = New StringBuilder(16834)
        For i As Integer = 0 To _list.Count - 1
            sb.Append(_list(i).Value)
            sb.Append(": ")
            sb.Append(_list(i).Key)
            sb.Append(Environment.NewLine)
        Next

        TextArea.Text = sb.ToString()
        TextArea.ajzt(0, 0)
    End Sub

    Private NotInheritable Class KeyThenValueComparer
        Inherits Comparer(Of KeyValuePair(Of String, String))
        Public Overrides Function Compare(ByVal x As KeyValuePair(Of String, String), ByVal y As KeyValuePair(Of String, String)) As Integer
            Dim res1 As Integer = String.Compare(x.Key, y.Key)
            Dim res2 As Integer
            If Not res1 = 0 Then
                res2 = res1
            Else
                res2 = String.Compare(x.Value, y.Value)
            End If

            Return res2
        End Function
    End Class

    Private NotInheritable Class ValueThenKeyComparer
        Inherits Comparer(Of KeyValuePair(Of String, String))
        Public Overrides Function Compare(ByVal x As KeyValuePair(Of String, String), ByVal y As KeyValuePair(Of String, String)) As Integer
            Dim res1 As Integer = String.Compare(x.Value, y.Value)
            Dim res2 As Integer
            If Not res1 = 0 Then
                res2 = res1
            Else
                res2 = String.Compare(x.Key, y.Key)
            End If

            Return res2
        End Function
    End Class
End Class
