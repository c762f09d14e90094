' Builds destination file paths for media files from a root folder plus a tag template held in the
' inherited Nodes, with optional per-file override rules. The constructors and the SetPath and
' SetParts methods fill Folder, Nodes and ApplyPattern. StripLeadingEmptyParts can then move
' leading literal text from Nodes into Folder. BuildFilePath takes the last matching rule or the
' base Nodes and formats them into the shared NamingTemplate builder. It trims and cleans every
' path segment, appends the extension and applies the configured character mappings.
' TryGetRootFolder uses the same shared builder, so calls that use it must not run concurrently.
Imports System.Text
Imports MusicBee.Media

''' <summary>
''' the custom folder template.
''' </summary>
''' <remarks></remarks>
Friend Class PathPattern
    Inherits NamingTemplate
    ''' <summary>
    ''' The root folder of the custom folder template
    ''' </summary>
    ''' <remarks></remarks>
    Public Folder As FolderPath

    ''' <summary>
    ''' When true and the file is cue-backed, BuildFilePath keeps the formatted folder but replaces
    ''' the formatted file name with the file's own base name.
    ''' </summary>
    Public ApplyPattern As Boolean = True

    ''' <summary>
    ''' Override rules are checked from last to first, and the first whose Source matches the file
    ''' wins; with no match the base template is used.
    ''' </summary>
    Public Rules() As ItemBox

    Public Sub New()
    End Sub

    Public Sub New(ByVal component As TagValue(), ByVal preserveRoot As Boolean)
        MyBase.New()
        MyBase.Nodes = component
        Me.ApplyPattern = preserveRoot
    End Sub

    ''' <summary>
    ''' the custom folder template with the root folder of the custom folder template
    ''' </summary>
    ''' <param name="catalog"></param>
    ''' <param name="component"></param>
    ''' <param name="preserveRoot"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal catalog As FolderPath, ByVal component As TagValue(), ByVal preserveRoot As Boolean)
        MyBase.New()
        Me.Folder = catalog
        MyBase.Nodes = component
        Me.ApplyPattern = preserveRoot
    End Sub

    ''' <summary>
    ''' The value argument chooses between the given root and an empty folder; Nodes are set only
    ''' when preserve is true, otherwise they stay as the base constructor leaves them.
    ''' </summary>
    Public Sub New(ByVal value As Boolean, ByVal root As String, ByVal preserve As Boolean, ByVal component As TagValue(), ByVal preservedirectories As Boolean)

        If value Then
            Me.Folder = New FolderPath(root)
        Else
            Me.Folder = FolderPath.Empty
        End If

        If preserve Then Me.SetNodes(component)
        Me.ApplyPattern = preservedirectories
    End Sub

    Public Sub New(ByVal component As String, ByVal preserveRoot As Boolean)
        MyBase.New()
        Me.SetPath(component, preserveRoot)
        Me.ApplyPattern = preserveRoot

    End Sub

    ''' <summary>
    ''' copy template
    ''' </summary>
    ''' <param name="template"></param>
    ''' <param name="preserveRoot"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal template As PathPattern, ByVal preserveRoot As Boolean)
        MyBase.New()
        Me.Folder = template.Folder


        If template.Nodes IsNot Nothing Then
            ' A new array is built, so later replacement of entries in this pattern's Nodes leaves
            ' the template's array untouched.
            MyBase.Nodes = New TagValue(template.Nodes.Length - 1) {}
            Array.Copy(template.Nodes, MyBase.Nodes, MyBase.Nodes.Length)
        End If

        Me.ApplyPattern = preserveRoot
    End Sub
    Public Function Clone2() As PathPattern
        Return New PathPattern(Me, Me.ApplyPattern)
    End Function
    ''' <summary>
    ''' Find the last slash "\". Return the parts after the last slash.
    ''' </summary>
    ''' <param name="components"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetTrailingParts(ByVal components() As TagValue) As TagValue()
        ' Walks backwards collecting nodes until a node whose value is a single backslash; nodes
        ' [Artist, "\", Album, " - ", Title] return [Album, " - ", Title]. With no backslash the
        ' whole array comes back.
        Dim array As New List(Of TagValue)()
        For i As Integer = components.Length - 1 To 0 Step -1
            If components(i).Value = "\" Then
                Exit For
            End If

            array.Add(components(i))
        Next
        ' Nodes were collected from the end, so reversing restores their original order.
        array.Reverse()
        Return array.ToArray()
    End Function
    ''' <summary>
    ''' Set the path nodes from the trimmed text.
    ''' </summary>
    ''' <param name="catalog"></param>
    ''' <param name="protecttrailingspace"></param>
    ''' <remarks></remarks>
    Public Sub SetPath(ByVal catalog As String, ByVal protecttrailingspace As Boolean)

        ' Trimming first keeps stray leading or trailing spaces out of the parsed nodes.
        MyBase.Nodes = NamingTemplate.ParseNodes(catalog.Trim())

        Me.ApplyPattern = protecttrailingspace
    End Sub

    Public Sub SetParts(ByVal components() As TagValue, ByVal protecttrailingspace As Boolean)

        MyBase.Nodes = components

        Me.ApplyPattern = protecttrailingspace
    End Sub
    ''' <summary>
    ''' Set the root folder and the path nodes from the trimmed path.
    ''' </summary>
    ''' <param name="catalog"></param>
    ''' <param name="path"></param>
    ''' <param name="preserveroot"></param>
    ''' <remarks></remarks>
    Public Sub SetPath(ByVal catalog As String, ByVal path As String, ByVal preserveroot As Boolean)
        Me.Folder = New FolderPath(catalog)
        'Trim the space from the start and the end of the string
        MyBase.Nodes = NamingTemplate.ParseNodes(path.Trim())

        Me.ApplyPattern = preserveroot
    End Sub
    ''' <summary>
    ''' Move the leading plain text parts into the root folder
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StripLeadingEmptyParts()


        Dim root As FolderPath = FolderPath.Empty
        Dim i As Integer = 0
        Dim lastIndex As Integer = MyBase.Nodes.Length - 1
        Do While i <= lastIndex
            ' A node ends the literal prefix when it carries a tag, has details, or has empty
            ' text; only plain text nodes before it move into the root.
            If MyBase.Nodes(i).Tag <> 0 OrElse MyBase.Nodes(i).Details IsNot Nothing OrElse String.IsNullOrEmpty(MyBase.Nodes(i).Value) Then
                ' If the very first node is not plain text, nothing changes: Folder and Nodes keep
                ' their current values.
                If 0 >= i Then Exit Sub

                Me.Folder = root

                ' With 5 nodes and the first non-literal at index 2, j is 2, so newArray has 3
                ' slots and receives nodes 2 to 4.
                Dim j As Integer = MyBase.Nodes.Length - i - 1
                Dim newArray(j) As TagValue
                Array.Copy(MyBase.Nodes, i, newArray, 0, newArray.Length)
                MyBase.Nodes = newArray
                Return
            End If

            ' Each literal is sanitized as a folder name and added as one path level, so literals
            ' "Music" and "Rock" give the root Music\Rock.
            root = FolderPath.Combine(root, FolderPath.SanitizeName(MyBase.Nodes(i).Value))
            i += 1
        Loop

        ' Every node was literal, so the whole template becomes the root and Nodes becomes an
        ' empty array.
        Me.Folder = root
        MyBase.Nodes = New TagValue(-1) {}
    End Sub

    Public Overrides Function CanFormat(ByVal file As MediaFile, Optional ByVal strict As Boolean = False) As Boolean
        If Rules Is Nothing OrElse Rules.Length = 0 Then
            Return MyBase.CanFormat(file, strict)
        End If
        ' Scanning from the end lets later rules override earlier ones; a matching rule is asked
        ' as a PathPattern, and with no match the base template answers.
        For i As Integer = Rules.Length - 1 To 0 Step -1
            If Rules(i).Source.IsMatch(file) Then
                Return DirectCast(Rules(i), PathPattern).CanFormat(file, strict)
            End If
        Next
        Return MyBase.CanFormat(file, strict)
    End Function

    Public Overrides Function CollectUsedTags(ByVal file As MediaFile) As List(Of TagCode)
        If Rules Is Nothing OrElse Rules.Length = 0 Then
            Return MyBase.CollectUsedTags(file)
        End If
        For i As Integer = Rules.Length - 1 To 0 Step -1
            If Rules(i).Source.IsMatch(file) Then
                Return DirectCast(Rules(i), PathPattern).CollectUsedTags(file)
            End If
        Next
        Return MyBase.CollectUsedTags(file)
    End Function

    Public Function BuildFilePath(ByVal file As MediaFile, ByVal extension As String) As FilePath2
        Return BuildFilePath(Folder, file, If(extension, file.Path.GetFullExtension()), 0)
    End Function

    Public Function BuildFilePath(ByVal rootFolder As FolderPath, ByVal file As MediaFile, ByVal extension As String, ByVal modeFlags As Integer) As FilePath2
        Dim ch As Char
        ' The builder is shared, so it is cleared and reused; it is created once, with room for
        ' 256 characters, only when none exists yet.
        Dim builder As StringBuilder = NamingTemplate.SharedBuilder
        If builder IsNot Nothing Then
            builder.Length = 0
        Else
            NamingTemplate.SharedBuilder = New StringBuilder(256)
            builder = NamingTemplate.SharedBuilder
        End If
        Dim scanIndex As Integer, start As Integer
        If rootFolder.IsEmpty() Then
            start = 0
        Else
            builder.Append(CStr(rootFolder))
            ' start marks where the formatted text begins, so the root itself is never cleaned
            ' below. A missing trailing backslash is added: root "D:\Music" gives "D:\Music\" and
            ' start 9.
            start = builder.Length
            If builder(start - 1) <> "\"c Then
                start += 1
                builder.Append("\"c)
            End If
        End If
        Dim current As Char
        Dim position As Integer, ruleIndex As Integer, mapIndex As Integer
        Dim formattedEnd As Integer = 0
        Dim invalidChar As Char
        Dim result As FilePath2
        Dim ruleApplied As Boolean = False
        If Rules IsNot Nothing Then
            For ruleIndex = Rules.Length - 1 To 0 Step -1
                If Rules(ruleIndex).Source.IsMatch(file) Then
                    ruleApplied = True
                    ' A matching rule with no nodes keeps the file's own base name as the whole
                    ' formatted part.
                    If Rules(ruleIndex).Nodes.Length = 0 Then
                        builder.Append(file.Path.GetBaseName())
                        Exit For
                    End If
                    formattedEnd = Rules(ruleIndex).FormatInto(file, builder)
                    Exit For
                End If
            Next
        End If
        If Not ruleApplied Then
            If Nodes.Length = 0 Then
                builder.Append(file.Path.GetBaseName())
            Else
                ' modeFlags is shifted into the bits above the low byte and combined with base
                ' mode 6 before being passed as the FormatMode.
                formattedEnd = NamingTemplate.Format(file, Nodes, CType(6 Or (modeFlags << 8), FormatMode), builder)
            End If
        End If
        ' A positive value from the formatter replaces start, so segment cleanup begins at that
        ' index instead of just after the root.
        If formattedEnd > 0 Then
            start = formattedEnd
        End If
        ' Each pass cleans one segment. It first removes leading spaces, dots, backslashes and
        ' invalid characters that map to a space. It then walks to the next backslash, mapping
        ' invalid characters and trimming trailing spaces and dots before that backslash.
        Do
            For scanIndex = start To builder.Length - 1
                current = builder(scanIndex)
                Select Case current
                    Case " "c, "."c, "\"c
                    Case Else
                        ' The leading trim stops at a valid name character, or at an invalid one
                        ' whose mapping is something other than a space.
                        If (current <> ":"c AndAlso current <> "/"c AndAlso current <> "*"c AndAlso current <> "?"c AndAlso current <> """"c AndAlso current <> "<"c AndAlso current <> ">"c AndAlso current <> "|"c AndAlso current >= " "c) OrElse AppSettings2.MapInvalidChar(current) <> " "c Then
                            Exit For
                        End If
                End Select
            Next
            ' For segment " .Album" with start on the space, scanIndex stops at 'A' two characters
            ' later, and both leading characters are removed.
            If scanIndex > start Then
                builder.Remove(start, scanIndex - start)
            End If
            position = start
            Do While position < builder.Length
                ch = builder(position)
                If ch = "\"c Then
                    ' Walks back from the character before the backslash over spaces, dots, and
                    ' invalid characters that map to a space.
                    For scanIndex = position - 1 To start Step -1
                        ch = builder(scanIndex)
                        Select Case ch
                            Case " "c, "."c
                            Case ":"c
                                If AppSettings2.MapInvalidChar(ch) <> " "c Then Exit For
                            Case Else
                                If ch <> "/"c AndAlso ch <> "*"c AndAlso ch <> "?"c AndAlso ch <> """"c AndAlso ch <> "<"c AndAlso ch <> ">"c AndAlso ch <> "|"c AndAlso ch >= " "c Then Exit For
                                If AppSettings2.MapInvalidChar(ch) <> " "c Then Exit For
                        End Select
                    Next
                    ' Nothing needs trimming before this backslash, so the inner loop ends with
                    ' position still on it, and the next pass starts right after it.
                    If scanIndex >= position - 1 Then
                        Exit Do
                    End If
                    ' For "Rock. \" with the backslash at position 6 and start 0, scanIndex stops
                    ' at 'k' (3), so 2 characters are removed at index 4, giving "Rock\" with
                    ' position 4.
                    builder.Remove(scanIndex + 1, position - 1 - scanIndex)
                    position = scanIndex + 1
                    Exit Do
                End If
                ' Control characters, space and reserved characters are replaced by their mapping;
                ' a mapping of ChrW(0) deletes the character, and the same position is examined
                ' again.
                If ch = ":"c OrElse ch = "/"c OrElse ch = "*"c OrElse ch = "?"c OrElse ch = """"c OrElse ch = "<"c OrElse ch = ">"c OrElse ch = "|"c OrElse ch <= " "c Then
                    ch = AppSettings2.MapInvalidChar(ch)
                    If ch <> ChrW(0) Then
                        builder(position) = ch
                    Else
                        builder.Remove(position, 1)
                        Continue Do
                    End If
                End If
                position += 1
            Loop
            ' The next pass starts just after the backslash that ended this segment; the loop ends
            ' once start reaches the end of the text.
            start = position + 1
        Loop While start < builder.Length
        builder.Append(extension)
        result = New FilePath2(builder.ToString())
        ' ApplyPattern acts only on cue-backed files, and only when the template has several nodes
        ' or a single tag node; the folder part is kept and the file's own base name replaces the
        ' formatted name.
        If ApplyPattern AndAlso file.IsCueBacked() Then
            If Nodes.Length > 1 OrElse (Nodes.Length = 1 AndAlso Nodes(0).Tag <> 0) Then
                result = New FilePath2(result.GetRaw().Substring(0, result.GetRaw().LastIndexOf("\"c) + 1) & file.Path.GetBaseName() & extension)
            End If
        End If
        ' Applies each configured character mapping to the whole path; a mapping for the dot is
        ' applied only before the extension, so the extension's own dot survives.
        For mapIndex = 0 To AppSettings2.InvalidCharMappings.Length - 1
            invalidChar = AppSettings2.InvalidCharMappings(mapIndex).Key
            If result.GetRaw().IndexOf(invalidChar) <> -1 Then
                If invalidChar <> "."c Then
                    result = CType(result.GetRaw().Replace(CStr(invalidChar), AppSettings2.InvalidCharMappings(mapIndex).Value), FilePath2)
                Else
                    result = CType(result.GetRaw().Substring(0, result.GetRaw().Length - extension.Length).Replace(".", AppSettings2.InvalidCharMappings(mapIndex).Value) & extension, FilePath2)
                End If
            End If
        Next
        Return TempFiles.ShortenPath(result)
    End Function

    Public Function BuildFileNameOrDefault(ByVal file As MediaFile, ByVal defaultName As String) As FilePath2
        Dim result As FilePath2
        ' Without a Title tag the given default name is returned; otherwise the template is
        ' formatted with no root folder and an empty extension.
        If Not file.HasTagValue(TagCode.Title) Then
            result = CType(defaultName, FilePath2)
        Else
            result = BuildFilePath(FolderPath.Empty, file, "", 0)
        End If
        Return result
    End Function

    Public Function TryGetRootFolder(ByRef root As FolderPath) As Boolean

        Dim builder As StringBuilder = NamingTemplate.SharedBuilder
        If builder IsNot Nothing Then
            builder.Length = 0
        Else
            NamingTemplate.SharedBuilder = New StringBuilder(256)
            builder = NamingTemplate.SharedBuilder
        End If

        ' Formats against an empty MediaFile; the returned count is taken as the length of the
        ' leading text that becomes the root folder.
        Dim count As Integer = Me.FormatInto(New MediaFile(), builder)

        Try
            ' A count of zero means there is no leading fixed text, which counts as success with
            ' an empty root.
            If count = 0 Then
                root = FolderPath.Empty
                Return True
            End If

            root = New FolderPath(builder.ToString().Substring(0, count))
            ' The result depends on whether the derived folder exists; any exception while
            ' building it gives False with an empty root.
            Return DeviceRegistry.PathExists(root)
        Catch
            root = FolderPath.Empty
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Describes the pattern and its rules.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Describe() As String

        Dim text As String = NamingTemplate.BuildString(MyBase.Nodes, True, False, False)

        ' A single rule is shown with its condition and its template; several rules are listed
        ' only as numbered conditions followed by "...".
        If Rules IsNot Nothing AndAlso Rules.Length > 0 Then

            text = text + " " + Localiser.GetText("Org.ctl.7DD64CC8", "except when:")
            If Rules.Length = 1 Then
                text = text & " " & Rules(0).Source.ToString() & " -> " & NamingTemplate.BuildString(Rules(0).Nodes, True, False, False)
            Else
                Dim i As Integer
                Dim lastIndex As Integer = Rules.Length - 1
                For i = 0 To lastIndex
                    text += " " & (i + 1).ToString() & ". " & Rules(i).Source.ToString() & "..."
                Next i
            End If
        End If


        Return text
    End Function
End Class
