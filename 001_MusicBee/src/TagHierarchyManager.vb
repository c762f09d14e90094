''' <summary>
''' Loads a tag hierarchy template from a text file into a shared tree and answers queries against
''' it: hierarchy paths, values under a path, genre splits and a genre's parent. Template text is
''' parsed by indentation, four spaces per level, and an optional "::Tag" suffix binds a node to a
''' tag. Bulk operations run under a lock on RootNode. They point currentTracks at the caller's
''' tracks and fill the per-tag cache tagValueFiles lazily through BuildTagLookup. They clear both
''' afterwards, so the cache only lives for one call. SetTrackCounts stores per-node file counts in
''' Flags. BuildTagGroups reports track values that the template does not list.
''' </summary>
Friend NotInheritable Class TagHierarchyManager
    ''' <summary>
    ''' Shared tree and the lock object for loading and bulk work; Children(0) is always the
    ''' synthetic "All" node that ParseTemplateInto inserts.
    ''' </summary>
    Public Shared ReadOnly RootNode As New TagNode 'root node
    Private Shared ReadOnly templatesFolder As FolderPath = FolderPath.GetSubFolder(AppEnvironment.ConfigurationFolder, "TagHierarchyTemplates")
    Private Shared loadedTemplateName As String
    ''' <summary>
    ''' Set only for the duration of a locked bulk call; BuildTagLookup reads its tracks from here.
    ''' </summary>
    Private Shared currentTracks As IList(Of MediaFile)
    Private Shared loadError As Exception
    ''' <summary>
    ''' Indexed by tag code (0 to 255); each slot maps a tag value, ignoring case, to the file paths
    ''' carrying it, and a Nothing slot means not built yet.
    ''' </summary>
    Private Shared ReadOnly tagValueFiles(255) As Dictionary(Of String, List(Of FilePath2)) 'temp data structure used for bulk transactions containing all tag values per requested tag

    Public Shared Function GetTemplateFile() As FilePath2
        Return TempFiles.ResolveFile(templatesFolder, SettingsHub.TagHierarchySettings.TemplateName & ".txt")
    End Function
    ''' <summary>
    ''' Each name is the file name without ".txt", so it can be used directly as a template name in
    ''' GetChildValues keys.
    ''' </summary>
    Public Shared Function GetTemplateFileNames() As List(Of String)
        Dim tags As New List(Of String)
        For Each f As FileSnapshot In FileServices.FileServices.FileSearch.GetFiles(templatesFolder, "*.txt", FileServices.SearchOption.TopDirectoryOnly, True)
            tags.Add(f.Location.GetNameWithoutExtension())
        Next
        Return tags
    End Function
    ''' <summary>
    ''' Returns the error from the most recent load; a cached tree is reused unless there is no
    ''' tree, replaceExisting is set, or the configured template name differs (ignoring case) from
    ''' the one loaded.
    ''' </summary>
    Public Shared Function LoadTemplates(ByVal replaceExisting As Boolean) As Exception
        SyncLock RootNode
            If RootNode.Children Is Nothing OrElse replaceExisting OrElse String.Compare(loadedTemplateName, SettingsHub.TagHierarchySettings.TemplateName, StringComparison.OrdinalIgnoreCase) <> 0 Then
                RootNode.Children = New List(Of TagNode)
                loadedTemplateName = SettingsHub.TagHierarchySettings.TemplateName
                Dim template As FilePath2 = GetTemplateFile()
                Dim data As Byte() = FileServices.FileServices.FileService.ReadAllBytes(template)
                ' Fallback only applies when the configured file is Genres.txt and is truly
                ' absent, so an unreadable existing file is not overwritten by the default.
                If data Is Nothing AndAlso String.Compare(template.GetFileName(), "Genres.txt", StringComparison.OrdinalIgnoreCase) = 0 AndAlso Not FileServices.FileServices.FileService.FileExists(template) Then
                    'the default genre template file Genres.txt was moved to Configuration, reinstate it for backward compatibility if needed
                    FileServices.FileServices.FileService.CopyFile(TempFiles.ResolveFile(AppEnvironment.ApplicationFolder, "TagHierarchyDefault.dat"), template, False, True)
                    data = FileServices.FileServices.FileService.ReadAllBytes(template)
                End If
                ' A missing or unreadable file leaves RootNode with an empty child list and
                ' records the error.
                If data Is Nothing Then
                    loadError = New IO.InvalidDataException(String.Format(Localiser.GetText("Main.msg.Temfimic", "Template file is missing or corrupted '{0}'"), template.GetFileName()))
                Else
                    Dim ex As NodeException = ParseTemplateInto(RootNode, Text.Encoding.UTF8.GetString(data).Replace(vbTab, "    "))
                    ' Unknown tag names alone do not fail the load; the tree is kept and the
                    ' sub-genre tag is recomputed from it.
                    If ex Is Nothing OrElse ex.HasUnconfiguredTags Then
                        AppSettings2.SubGenreTag = FindSubGenreTag(RootNode)
                        loadError = Nothing
                    Else
                        loadError = ex
                    End If
                End If
            End If
            Return loadError
        End SyncLock
    End Function

    ''' <summary>
    ''' FileMode.Create truncates any existing file; StreamWriter writes UTF-8, matching the UTF-8
    ''' decoding used when loading.
    ''' </summary>
    Public Shared Sub SaveTemplate(ByVal template As String)
        Using stream As IO.FileStream = FileServices.FileServices.FileService.OpenFileStream(GetTemplateFile(), IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 65536, False)
            Using writer As New IO.StreamWriter(stream)
                writer.Write(template)
            End Using
        End Using
    End Sub
    ''' <summary>
    ''' Depth-first search for the first child, under any GenreSplits node, whose tag is neither
    ''' None nor GenreSplits. For example, Rock::Genre with a child Punk::Style yields the Style
    ''' tag. Returns the default enum value when nothing qualifies.
    ''' </summary>
    Private Shared Function FindSubGenreTag(ByVal parent As TagNode) As RenriLix.Media.TagCode
        Dim nodes As List(Of TagNode) = parent.Children
        If nodes IsNot Nothing AndAlso nodes.Count > 0 Then
            ' Direct children of a genre node are checked before descending, so a nearer sub-genre
            ' tag wins over a deeper one.
            If parent.Tag = RenriLix.Media.TagCode.GenreSplits Then
                For index As Integer = 0 To nodes.Count - 1
                    Select Case nodes(index).Tag
                        Case RenriLix.Media.TagCode.None
                        Case RenriLix.Media.TagCode.GenreSplits
                        Case Else
                            Return nodes(index).Tag
                    End Select
                Next
            End If
            For index As Integer = 0 To nodes.Count - 1
                Dim result As RenriLix.Media.TagCode = FindSubGenreTag(nodes(index))
                If result <> Nothing Then
                    Return result
                End If
            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Ensures a tree is loaded, then lists every node's full caption path in pre-order.
    ''' </summary>
    Public Shared Function GetHierarchyPaths() As List(Of String)
        LoadTemplates(False)
        Dim keys As New List(Of String)
        GetHierarchyPaths(RootNode, keys)
        Return keys
    End Function
    Private Shared Sub GetHierarchyPaths(ByVal parent As TagNode, ByVal keys As List(Of String))
        Dim nodes As List(Of TagNode) = parent.Children
        If nodes IsNot Nothing Then
            For index As Integer = 0 To nodes.Count - 1
                Dim child As TagNode = nodes(index)
                ' Nodes without a caption, such as the "All" node, are skipped together with their
                ' subtree. The "|" separator becomes "/" so the result matches the path format
                ' GetChildValues splits on.
                If child.Caption IsNot Nothing Then
                    keys.Add(child.Caption.Replace("|"c, "/"c))
                    GetHierarchyPaths(child, keys)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' The key is an optional "[TemplateName]" prefix followed by a "/"-separated path of node
    ''' keys. It returns that node's key, if it has the requested tag, plus the keys of all
    ''' descendants with that tag. An empty or null key gives an empty list.
    ''' </summary>
    Public Shared Function GetChildValues(ByVal key As String, ByVal tagId As RenriLix.Media.TagCode) As List(Of String)
        Dim values As New List(Of String)
        If String.IsNullOrEmpty(key) Then
            Return values
        End If
        Dim templateName As String = Nothing
        ' Example: "[Moods]Calm/Ambient" gives templateName "Moods" and key "Calm/Ambient";
        ' without a closing "]" the whole string stays the key.
        If key.StartsWith("[") Then
            Dim endIndex As Integer = key.IndexOf("]"c, 1)
            If endIndex <> -1 Then
                templateName = key.Substring(1, endIndex - 1)
                key = key.Substring(endIndex + 1)
            End If
        End If
        Dim node As TagNode
        ' The current template uses the shared, cached tree; any other template is parsed into a
        ' throwaway root each call, and its parse errors are ignored.
        If templateName Is Nothing OrElse String.Compare(templateName, SettingsHub.TagHierarchySettings.TemplateName, StringComparison.OrdinalIgnoreCase) = 0 Then
            LoadTemplates(False)
            node = FindNode(RootNode, key.Split("/"c), 0)
        Else
            Dim data As Byte() = FileServices.FileServices.FileService.ReadAllBytes(TempFiles.ResolveFile(templatesFolder, templateName & ".txt"))
            If data Is Nothing Then
                node = Nothing
            Else
                Dim root As New TagNode
                ParseTemplateInto(root, Text.Encoding.UTF8.GetString(data).Replace(vbTab, "    "))
                node = FindNode(root, key.Split("/"c), 0)
            End If
        End If
        If node IsNot Nothing Then
            ' Genre is translated because the parser stores Genre and Genres nodes as GenreSplits.
            If tagId = RenriLix.Media.TagCode.Genre Then
                tagId = RenriLix.Media.TagCode.GenreSplits
            End If
            If node.Tag = tagId Then
                values.Add(node.Key)
            End If
            GetChildValues(node, tagId, values)
        End If
        Return values
    End Function
    ''' <summary>
    ''' Follows keys one level per call, matching node keys ignoring case. The first match at each
    ''' level is taken, even if its branch later fails.
    ''' </summary>
    Private Shared Function FindNode(ByVal parent As TagNode, ByVal keys() As String, ByVal depth As Integer) As TagNode
        Dim nodes As List(Of TagNode) = parent.Children
        If nodes IsNot Nothing Then
            Dim key As String = keys(depth)
            For index As Integer = 0 To nodes.Count - 1
                Dim node As TagNode = nodes(index)
                If String.Compare(node.Key, key, StringComparison.OrdinalIgnoreCase) = 0 Then
                    If depth = keys.Length - 1 Then
                        Return node
                    Else
                        Return FindNode(node, keys, depth + 1)
                    End If
                End If
            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Pre-order walk adding the key of every descendant tagged tagId; duplicates are kept.
    ''' </summary>
    Private Shared Sub GetChildValues(ByVal parent As TagNode, ByVal tagId As RenriLix.Media.TagCode, ByVal values As List(Of String))
        Dim nodes As List(Of TagNode) = parent.Children
        If nodes IsNot Nothing Then
            For index As Integer = 0 To nodes.Count - 1
                Dim child As TagNode = nodes(index)
                If child.Tag = tagId Then
                    values.Add(child.Key)
                End If
                GetChildValues(child, tagId, values)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Empty result when value is empty or no sub-genre tag was found while loading; value must not
    ''' be null.
    ''' </summary>
    Public Shared Function GetSplitValues(ByVal value As String) As List(Of String)
        Dim keys As New List(Of String)
        If value.Length > 0 AndAlso AppSettings2.SubGenreTag <> Nothing Then
            GetSplitValues(RootNode, value, keys)
        End If
        Return keys
    End Function
    ''' <summary>
    ''' Finds the first GenreSplits node whose key equals value and collects its direct children
    ''' tagged with the sub-genre tag.
    ''' </summary>
    Private Shared Sub GetSplitValues(ByVal parent As TagNode, ByVal value As String, ByVal keys As List(Of String))
        Dim nodes As List(Of TagNode) = parent.Children
        If parent.Tag = RenriLix.Media.TagCode.GenreSplits AndAlso String.Compare(parent.Key, value, StringComparison.OrdinalIgnoreCase) = 0 Then
            If nodes IsNot Nothing Then
                For index As Integer = 0 To nodes.Count - 1
                    Dim node As TagNode = nodes(index)
                    If node.Tag = AppSettings2.SubGenreTag Then
                        keys.Add(node.Key)
                    End If
                Next
            End If
        ElseIf nodes IsNot Nothing Then
            For index As Integer = 0 To nodes.Count - 1
                GetSplitValues(nodes(index), value, keys)
                If keys.Count > 0 Then
                    Exit For
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Reverse of GetSplitValues: given a sub-genre value, returns the key of the genre node above
    ''' it, or Nothing.
    ''' </summary>
    Public Shared Function GetGenreParent(ByVal value As String) As String
        If value.Length > 0 AndAlso AppSettings2.SubGenreTag <> Nothing Then
            Return GetGenreParent(RootNode, value)
        End If
        Return Nothing
    End Function
    Private Shared Function GetGenreParent(ByVal parent As TagNode, ByVal value As String) As String
        Dim nodes As List(Of TagNode) = parent.Children
        If nodes IsNot Nothing Then
            For index As Integer = 0 To nodes.Count - 1
                Dim node As TagNode = nodes(index)
                ' Below a non-genre node the search recurses; directly under a GenreSplits node
                ' only its children are compared, not deeper levels.
                If parent.Tag <> RenriLix.Media.TagCode.GenreSplits Then
                    Dim result As String = GetGenreParent(node, value)
                    If result IsNot Nothing Then
                        Return result
                    End If
                ElseIf node.Tag = AppSettings2.SubGenreTag AndAlso String.Compare(node.Key, value, StringComparison.OrdinalIgnoreCase) = 0 Then
                    Return parent.Key
                End If
            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Validates template text by parsing into a discarded tree. Tabs are not replaced here, so
    ''' leading tabs are reported.
    ''' </summary>
    Public Shared Function ParseTemplate(ByVal template As String) As NodeException
        Return ParseTemplateInto(New TagNode, template)
    End Function
    ''' <summary>
    ''' Returns Nothing on success. On a syntax problem it returns an exception carrying the
    ''' offending text and character offsets. When only unknown tag names occur it returns one
    ''' listing them, and the tree is still built.
    ''' </summary>
    Private Shared Function ParseTemplateInto(ByVal rootNode As TagNode, ByVal template As String) As NodeException
        Dim line As String = Nothing
        Dim lineStart As Integer = 0
        Dim lineEnd As Integer = 0
        Try
            Dim tagNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Using reader As New IO.StringReader(template)
                Dim parentNode As TagNode = rootNode
                ' The "All" entry's key starts with a space, so it cannot collide with a trimmed
                ' template key.
                parentNode.Children = New List(Of TagNode) From {New TagNode With {.Key = " " & Localiser.GetText("Main.menu.All", "All")}}
                Dim parentNodes As New List(Of TagNode)
                Dim level As Integer = 0 'current indentation
                Dim currentKey As String = Nothing
                Dim lineNumber As Integer = 0 'current line
                Dim cursor As Integer
                Do
                    line = reader.ReadLine
                    If line Is Nothing Then Exit Do
                    ' After a completed loop cursor equals line.Length, so lines of only spaces
                    ' and empty lines skip node creation.
                    For cursor = 0 To line.Length - 1
                        If line.Chars(cursor) <> " "c Then
                            If cursor Mod 4 = 0 Then
                                Exit For
                            Else
                                Return New NodeException(line.TrimStart(), Localiser.GetText("TM.msg.Indmbm4s", "Indentation must be a multiple of 4 spaces."), lineStart, lineEnd)
                            End If
                        End If
                    Next
                    If cursor < line.Length Then
                        Dim tagId As RenriLix.Media.TagCode = Nothing
                        Dim nodeStart As Integer = cursor
                        Dim nodeText As String
                        ' The last "::" on the line separates the node text from the tag name; -1
                        ' or a position inside the indent means no tag.
                        Dim tagSelectorIndex As Integer = line.LastIndexOf("::")
                        If tagSelectorIndex < nodeStart Then
                            nodeText = line.Substring(nodeStart).TrimEnd()
                        Else
                            nodeText = line.Substring(nodeStart, tagSelectorIndex - nodeStart).TrimEnd()
                            Dim tagName As String = line.Substring(tagSelectorIndex + 2).TrimEnd()
                            ' Unrecognised names get code 255, the last slot of tagValueFiles, and
                            ' are collected for the returned exception.
                            If Not TagCache.TryParseTag(tagName, tagId) Then
                                tagNames.Add(tagName) 'Keep an account of all removed custom tags
                                tagId = CType(255, RenriLix.Media.TagCode)
                            ElseIf tagId = RenriLix.Media.TagCode.Artist Then
                                tagId = RenriLix.Media.TagCode.ArtistPeople
                            ElseIf tagId = RenriLix.Media.TagCode.Composer Then
                                tagId = RenriLix.Media.TagCode.ComposerPeople
                            ElseIf tagId = RenriLix.Media.TagCode.Genre OrElse tagId = RenriLix.Media.TagCode.Genres Then
                                tagId = RenriLix.Media.TagCode.GenreSplits
                            End If

                        End If
                        If nodeText.Length > 0 AndAlso Not nodeText.StartsWith("//") Then
                            ' lineNumber counts every non-blank line, comment lines included, so
                            ' this check only applies to the first non-blank line.
                            If lineNumber = 0 AndAlso cursor > 0 Then
                                Return New NodeException(nodeText, Localiser.GetText("TM.msg.Tfinomsflz", "The first node must start from level zero with no indentation."), lineStart, lineEnd + cursor)
                            ElseIf nodeText.Chars(0) = ChrW(9) Then
                                Return New NodeException(nodeText, "Indentation must use 4 spaces and no tabs.", lineStart, lineEnd + cursor)
                            ElseIf cursor > level Then
                                If cursor > level + 4 Then
                                    Return New NodeException(nodeText, Localiser.GetText("TM.msg.Tpnmbmori", "The parent node may be missing otherwise reduce the indentation level."), lineStart, lineEnd + cursor)
                                Else
                                    level = cursor
                                    parentNodes.Add(parentNode)
                                    parentNode = parentNode.Children(parentNode.Children.Count - 1)
                                    currentKey = parentNode.Caption
                                End If
                            ElseIf cursor < level Then
                                ' Indents are multiples of 4, so popping one parent per 4 spaces
                                ' lands exactly on the parent for this level.
                                While level > cursor
                                    Dim index As Integer = parentNodes.Count - 1
                                    parentNode = parentNodes(index)
                                    parentNodes.RemoveAt(index)
                                    level -= 4
                                End While
                                currentKey = parentNode.Caption
                            End If
                            Dim newNode As New TagNode With {
                                .Caption = If(currentKey Is Nothing, nodeText, currentKey & "|" & nodeText),
                                .Key = nodeText,
                                .Tag = tagId
                            }
                            If parentNode.Children Is Nothing Then
                                parentNode.Children = New List(Of TagNode)
                            End If
                            parentNode.Children.Add(newNode)
                        End If
                        lineNumber += 1
                    End If
                    ' Offsets advance by the line length plus two, counting a two-character line
                    ' break for each line.
                    lineStart = lineEnd
                    lineEnd += line.Length + 2
                Loop
            End Using
            ' Only unknown tag names remain at this point, so such an exception still means the
            ' tree was built.
            If tagNames.Count = 0 Then Return Nothing
            Return New NodeException(tagNames)
        Catch ex As Exception
            Return New NodeException(line, ex.Message, lineStart, lineEnd)
        End Try
    End Function
    ''' <summary>
    ''' Null tracks only marks "All" as -1. Otherwise each node's Flags becomes a file count, 0 for
    ''' no files, or -1 when a tagged node has none but its descendants do. "All" gets the track
    ''' count, or -1 when it is zero.
    ''' </summary>
    Public Shared Sub SetTrackCounts(ByVal tracks() As MediaFile)
        SyncLock RootNode
            If tracks Is Nothing Then
                RootNode.Children(0).Flags = -1
                Return
            End If
            currentTracks = tracks
            ' The cache is cleared before and after so lookups never outlive this call's track
            ' list.
            Array.Clear(tagValueFiles, 0, 256)
            SetTrackCounts(RootNode)
            RootNode.Children(0).Flags = If(tracks.Length = 0, -1, tracks.Length)
            Array.Clear(tagValueFiles, 0, 256)
            currentTracks = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' Tagged nodes are counted from the cached lookup before their children are visited; untagged
    ''' group nodes are counted after them.
    ''' </summary>
    Private Shared Sub SetTrackCounts(ByVal parent As TagNode)
        If parent.Tag <> Nothing AndAlso parent.HasTag() Then
            Dim lookup As Dictionary(Of String, List(Of FilePath2))
            Dim field As RenriLix.Media.TagCode = parent.Tag
            If tagValueFiles(field) IsNot Nothing Then
                lookup = tagValueFiles(field)
            Else
                lookup = BuildTagLookup(field)
            End If
            Dim files As List(Of FilePath2) = Nothing
            lookup.TryGetValue(parent.Key, files)
            If files Is Nothing Then
                parent.Flags = 0
            Else
                ' A file can appear more than once in an artist list when it yields the same name
                ' repeatedly, so paths are deduplicated before counting.
                If parent.Tag = RenriLix.Media.TagCode.ArtistPeople AndAlso files.Count > 1 Then
                    Dim distinctFiles As New HashSet(Of FilePath2)(files.Count, PathComparer2.Instance)
                    For Each f In files
                        distinctFiles.Add(f)
                    Next
                    parent.Flags = distinctFiles.Count
                Else
                    parent.Flags = files.Count
                End If
            End If
        End If
        Dim children As List(Of TagNode) = parent.Children
        If children IsNot Nothing Then
            Dim childrenHaveFiles As Boolean = False
            For index As Integer = 0 To children.Count - 1
                Dim child As TagNode = children(index)
                SetTrackCounts(child)
                If child.Flags > 0 Then
                    childrenHaveFiles = True
                End If
            Next
            ' For a group node the result is the number of distinct files across all tagged
            ' descendants, using the counts set by the child pass above.
            If parent.Tag = Nothing Then
                Dim distinctFiles As New HashSet(Of FilePath2)(17, PathComparer2.Instance)
                CollectFiles(parent, distinctFiles)
                parent.Flags = distinctFiles.Count
            ElseIf parent.Tag <> Nothing AndAlso parent.HasTag() AndAlso parent.Flags = 0 Then
                If childrenHaveFiles Then
                    parent.Flags = -1
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Descends through untagged nodes and merges the paths of tagged nodes whose Flags are
    ''' positive, so SetTrackCounts must have run first.
    ''' </summary>
    Private Shared Sub CollectFiles(ByVal parent As TagNode, ByVal distinctFiles As HashSet(Of FilePath2))
        Dim nodes As List(Of TagNode) = parent.Children
        If nodes IsNot Nothing Then
            For index As Integer = 0 To nodes.Count - 1
                Dim node As TagNode = nodes(index)
                If node.Tag = Nothing Then
                    CollectFiles(node, distinctFiles)
                ElseIf node.Flags > 0 Then
                    Dim field As RenriLix.Media.TagCode = node.Tag
                    Dim lookup As Dictionary(Of String, List(Of FilePath2))
                    If tagValueFiles(field) IsNot Nothing Then
                        lookup = tagValueFiles(field)
                    Else
                        lookup = BuildTagLookup(field)
                    End If
                    Dim files As List(Of FilePath2) = Nothing
                    lookup.TryGetValue(node.Key, files)
                    distinctFiles.UnionWith(files)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Builds lookups for every tag in the tree and removes each template key from them, leaving
    ''' only track values the template lacks. The first result, with no file, lists all of those
    ''' leftover values. Unless firstTagOnly is set, one result follows per track that carries any
    ''' of them.
    ''' </summary>
    Public Shared Function BuildTagGroups(ByVal tracks As IList(Of MediaFile), ByVal firstTagOnly As Boolean) As List(Of TagSpecification)
        SyncLock RootNode
            currentTracks = tracks
            Array.Clear(tagValueFiles, 0, 256)
            ' Walking the tree also builds the lookup for each tag it meets, so the later scan
            ' over 256 slots finds exactly the tags used by the template.
            RemoveTemplateValues(RootNode)
            Dim fileListTagTemp As New List(Of RenriLix.Media.TagCode)
            Dim fileListTempData As New List(Of Dictionary(Of String, List(Of FilePath2)))
            For index As Integer = 0 To 255
                If tagValueFiles(index) IsNot Nothing Then
                    fileListTagTemp.Add(CType(index, RenriLix.Media.TagCode))
                    fileListTempData.Add(tagValueFiles(index))
                End If
            Next
            Array.Clear(tagValueFiles, 0, 256)
            currentTracks = Nothing
            Dim fileListTag() As RenriLix.Media.TagCode = fileListTagTemp.ToArray
            Dim fileListData() As Dictionary(Of String, List(Of FilePath2)) = fileListTempData.ToArray
            Dim results As New List(Of TagSpecification)
            Dim entries As New List(Of TagEntry)()
            For index As Integer = 0 To fileListTag.Length - 1
                For Each kvp In fileListData(index)
                    entries.Add(New TagEntry(fileListTag(index), kvp.Key))
                Next
            Next
            results.Add(New TagSpecification(Nothing, entries))
            If firstTagOnly = False Then
                ' Fixed 100-slot buffer reused for each file's values.
                Dim keys(99) As String
                For Each file In tracks
                    entries.Clear()
                    For tagIndex As Integer = 0 To fileListTag.Length - 1
                        Dim keysCount As Integer = file.GetTagValues(fileListTag(tagIndex), keys)
                        ' Loops from 0 to the returned count inclusive, the same bounds
                        ' BuildTagLookup uses.
                        For index As Integer = 0 To keysCount
                            Dim files As List(Of FilePath2) = Nothing
                            If fileListData(tagIndex).TryGetValue(keys(index), files) Then
                                entries.Add(New TagEntry(fileListTag(tagIndex), keys(index)))
                            End If
                        Next
                    Next
                    If entries.Count > 0 Then
                        results.Add(New TagSpecification(file, entries))
                    End If
                Next
            End If
            Return results
        End SyncLock
    End Function
    ''' <summary>
    ''' Removes each tagged node's key from its tag's lookup, building the lookup first if needed;
    ''' keys never present are ignored.
    ''' </summary>
    Private Shared Sub RemoveTemplateValues(ByVal parent As TagNode)
        Dim nodes As List(Of TagNode)
        If parent.Tag <> Nothing AndAlso parent.HasTag() Then
            Dim lookup As Dictionary(Of String, List(Of FilePath2))
            Dim field As RenriLix.Media.TagCode = parent.Tag
            If tagValueFiles(field) IsNot Nothing Then
                lookup = tagValueFiles(field)
            Else
                lookup = BuildTagLookup(field)
            End If
            lookup.Remove(parent.Key)
        End If
        nodes = parent.Children
        If nodes IsNot Nothing Then
            For index As Integer = 0 To nodes.Count - 1
                RemoveTemplateValues(nodes(index))
            Next
        End If
    End Sub
    ''' <summary>
    ''' Scans every current track once and maps each value of the field, ignoring case, to the paths
    ''' of files carrying it. The result is cached in tagValueFiles. currentTracks must be set.
    ''' </summary>
    Private Shared Function BuildTagLookup(ByVal field As RenriLix.Media.TagCode) As Dictionary(Of String, List(Of FilePath2))
        Dim tracks As IList(Of MediaFile) = currentTracks
        ' Initial capacity assumes about one distinct value per ten tracks; a zero count is
        ' allowed.
        Dim lookup As New Dictionary(Of String, List(Of FilePath2))(tracks.Count \ 10, StringComparer.OrdinalIgnoreCase)
        Dim keys(99) As String
        For index As Integer = 0 To tracks.Count - 1
            Dim file As MediaFile = tracks(index)
            Dim keyCount As Integer
            ' Artist-people lookups read split values of tag code 33 instead of the field itself.
            If field <> RenriLix.Media.TagCode.ArtistPeople Then
                keyCount = file.GetTagValues(field, keys)
            Else
                keyCount = file.GetTagValuesSplit(CType(33, RenriLix.Media.TagCode), keys, True)
            End If
            ' Indices 0 through keyCount inclusive are read from the buffer for each file.
            For i As Integer = 0 To keyCount
                Dim key As String = keys(i)
                Dim list As List(Of FilePath2) = Nothing
                If Not lookup.TryGetValue(key, list) Then
                    list = New List(Of FilePath2)
                    lookup.Add(key, list)
                End If
                list.Add(DragDropUtil.GetFilePath(file))
            Next
        Next
        tagValueFiles(field) = lookup
        Return lookup
    End Function
End Class
