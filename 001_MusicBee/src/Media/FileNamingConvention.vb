' Builds destination paths for media files from an optional root folder and a list of naming
' rules. A per-file override is chosen from the Exceptions array by running each one's Query
' against the file. GetFormatedUrl writes the root, then the formatted rule output, into the
' shared StringBuilder NamingConvention.formatedValue. It then cleans each path segment,
' optionally restores a virtual file's own name, applies the custom character mapping and makes
' the path NTFS compliant. TryGetRootPath reuses the same shared buffer, so a caller must copy the
' text out before the next formatting call.
Imports System.Text
Namespace Media
Friend Class FileNamingConvention
    Inherits NamingConvention

    Public RootFolderPath As FolderLocation
    Public KeepVirtualFilename As Boolean = True
    ''' <summary>
    ''' Scanned from the last element to the first, so when several queries match a file, the later
    ''' exception wins.
    ''' </summary>
    Public Exceptions() As FileNamingException

    Public Sub New()
    End Sub

    Public Sub New(ByVal rules() As NamingRule, ByVal keepVirtualFilename As Boolean)
        Me.Rules = rules
        Me.KeepVirtualFilename = keepVirtualFilename
    End Sub

    Public Sub New(ByVal folderPath As FolderLocation, ByVal rules() As NamingRule, ByVal keepVirtualFilename As Boolean)
        Me.RootFolderPath = folderPath
        Me.Rules = rules
        Me.KeepVirtualFilename = keepVirtualFilename
    End Sub

    Public Sub New(ByVal usePathNaming As Boolean, ByVal path As String, ByVal useFileNaming As Boolean, ByVal fileNaming() As NamingRule, ByVal keepVirtualFilename As Boolean)
        ' When path naming is off, the root is FolderLocation.Empty, and GetFormatedUrl then
        ' starts the generated text at offset 0.
        If Not usePathNaming Then RootFolderPath = FolderLocation.Empty Else RootFolderPath = New FolderLocation(path)
        If useFileNaming Then Me.SetRules(fileNaming, keepVirtualFilename)
        Me.KeepVirtualFilename = keepVirtualFilename
    End Sub

    Public Sub New(ByVal template As String, ByVal keepVirtualFilename As Boolean)
        Me.Parse(template, keepVirtualFilename)
        Me.KeepVirtualFilename = keepVirtualFilename
    End Sub

    ''' <summary>
    ''' Copies the root and the rule array into a new array, so replacing the clone's Rules leaves
    ''' the template untouched. Exceptions are not carried over.
    ''' </summary>
    Public Sub New(ByVal template As FileNamingConvention, ByVal keepVirtualFilename As Boolean)
        Me.RootFolderPath = template.RootFolderPath
        If template.Rules IsNot Nothing Then
            ReDim Me.Rules(template.Rules.Length - 1)
            Array.Copy(template.Rules, Me.Rules, Me.Rules.Length)
        End If
        Me.KeepVirtualFilename = keepVirtualFilename
    End Sub

    Public Function Clone() As FileNamingConvention
        ' The clone keeps this instance's KeepVirtualFilename setting.
        Return New FileNamingConvention(Me, KeepVirtualFilename)
    End Function

    Public Overloads Sub Parse(ByVal template As String, ByVal keepVirtualFilename As Boolean)
        Me.Rules = NamingConvention.GetRules(template.Trim)
        Me.KeepVirtualFilename = keepVirtualFilename
    End Sub

    Public Sub SetRules(ByVal naming() As NamingRule, ByVal keepVirtualFilename As Boolean)
        Rules = naming
        Me.KeepVirtualFilename = keepVirtualFilename
    End Sub

    Public Overloads Sub Parse(ByVal path As String, ByVal template As String, ByVal keepVirtualFilename As Boolean)
        Me.RootFolderPath = New FolderLocation(path)
        Me.Rules = NamingConvention.GetRules(template.Trim)
        Me.KeepVirtualFilename = keepVirtualFilename
    End Sub

    ''' <summary>
    ''' Moves leading literal rules into RootFolderPath as folder names. For example, rules
    ''' [Music][Rock][%artist%] become root Music\Rock with rules [%artist%]. Scanning stops at the
    ''' first rule that has a field, conditional rules or empty text. If that is rule 0, nothing
    ''' changes.
    ''' </summary>
    Public Sub SetPathFromRules()
        Dim path As FolderLocation = FolderLocation.Empty
        For i As Integer = 0 To Me.Rules.Length - 1
            If Me.Rules(i).Field <> TagCode.None OrElse Me.Rules(i).ConditionalRules IsNot Nothing OrElse String.IsNullOrEmpty(Me.Rules(i).Text) Then
                If i > 0 Then
                    Me.RootFolderPath = path
                    Dim newRules(Me.Rules.Length - i - 1) As NamingRule
                    Array.Copy(Me.Rules, i, newRules, 0, newRules.Length)
                    Me.Rules = newRules
                End If
                Return
            Else
                path = FolderLocation.BuildPath(path, FolderLocation.GetLocalFolderName(Me.Rules(i).Text))
            End If
        Next
        ' Reached only when every rule is literal: the whole template becomes the root and no
        ' rules remain.
        Me.RootFolderPath = path
        Me.Rules = New NamingRule() {}
    End Sub

    ''' <summary>
    ''' Delegates to the last exception whose query matches the file, otherwise to the base rules.
    ''' </summary>
    Public Overrides Function IsAnyMissingTags(ByVal [file] As MediaFile, Optional ByVal excludeFilename As Boolean = False) As Boolean
        If Me.Exceptions Is Nothing OrElse Me.Exceptions.Length = 0 Then Return MyBase.IsAnyMissingTags([file], excludeFilename)
        For i As Integer = Me.Exceptions.Length - 1 To 0 Step -1
            If Me.Exceptions(i).Query.Compare([file]) Then Return Me.Exceptions(i).IsAnyMissingTags([file], excludeFilename)
        Next
        Return MyBase.IsAnyMissingTags([file], excludeFilename)
    End Function

    Public Overrides Function GetMissingTags(ByVal [file] As MediaFile) As List(Of TagCode)
        If Me.Exceptions Is Nothing OrElse Me.Exceptions.Length = 0 Then Return MyBase.GetMissingTags([file])
        For i As Integer = Me.Exceptions.Length - 1 To 0 Step -1
            If Me.Exceptions(i).Query.Compare([file]) Then Return Me.Exceptions(i).GetMissingTags([file])
        Next
        Return MyBase.GetMissingTags([file])
    End Function

    Public Overloads Function GetFormatedUrl(ByVal file As MediaFile, Optional ByVal extension As String = Nothing) As Url
        ' With no extension given, the file's current extension is kept.
        Return GetFormatedUrl(Me.RootFolderPath, file, If(extension, file.Url.FilenameExtension), -1)
    End Function

    Public Overloads Function GetFormatedUrl(ByVal rootPath As FolderLocation, ByVal file As MediaFile, ByVal extension As String, Optional ByVal sourceFileIndex As Integer = -1) As Url
        Dim isTruncated As Boolean = False
        Return GetFormatedUrl(rootPath, file, extension, sourceFileIndex, isTruncated)
    End Function

    ''' <summary>
    ''' startOffset marks where generated text begins, so the cleaning loop below never touches the
    ''' root folder text.
    ''' </summary>
    Public Overloads Function GetFormatedUrl(ByVal rootPath As FolderLocation, ByVal file As MediaFile, ByVal extension As String, ByVal sourceFileIndex As Integer, ByRef isTruncated As Boolean) As Url
        Dim sb As StringBuilder = NamingConvention.formatedValue
        If sb Is Nothing Then
            NamingConvention.formatedValue = New StringBuilder(256)
            sb = NamingConvention.formatedValue
        Else
            sb.Length = 0
        End If
        Dim startOffset As Integer
        If rootPath.IsEmpty Then
            startOffset = 0
        Else
            sb.Append(CStr(rootPath))
            startOffset = sb.Length
            ' Adds a separator only when the root lacks one, keeping startOffset at the first
            ' generated character.
            If sb.Chars(startOffset - 1) <> "\"c Then
                startOffset += 1
                sb.Append("\"c)
            End If
        End If
        Dim isException As Boolean = False
        If Me.Exceptions IsNot Nothing Then
            For i As Integer = Me.Exceptions.Length - 1 To 0 Step -1
                If Me.Exceptions(i).Query.Compare([file]) Then
                    isException = True
                    ' An exception with no rules keeps the file's original name under the root.
                    If Me.Exceptions(i).Rules.Length = 0 Then
                        sb.Append([file].Url.FilenameWithoutExtension)
                        Exit For
                    End If
                    Me.Exceptions(i).GetFormatedValue([file], True, True, sb, startOffset)
                    Exit For
                End If
            Next
        End If
        If Not isException Then
            If Rules.Length = 0 Then
                sb.Append([file].Url.FilenameWithoutExtension)
            Else
                GetFormatedValue(Rules, [file], sourceFileIndex, NamingFieldFormat.FormatFill, True, sb, startOffset)
            End If
        End If

        ' Each pass cleans one segment starting at startOffset. It first strips leading spaces,
        ' dots, backslashes and invalid characters that map to a space. Then, on reaching a
        ' backslash, it trims spaces, dots and such characters before it. Example: "  .Artist
        ' .\Album" becomes "Artist\Album" after the first pass. The second pass starts at "Album".
        Do
            Dim i As Integer = startOffset
            Do While i < sb.Length
                Select Case sb.Chars(i)
                    Case " "c, "."c, "\"c
                    Case ":"c, "/"c, "*"c, "?"c, """"c, "<"c, ">"c, "|"c, Is < " "c
                        If Settings.EnvironmentConfiguration.MappedInvalidChar(sb.Chars(i)) <> " "c Then Exit Do
                    Case Else : Exit Do
                End Select
                i += 1
            Loop
            ' Leading removal is done in one Remove call after counting, rather than per
            ' character.
            If i > startOffset Then sb.Remove(startOffset, i - startOffset)

            i = startOffset
            Do While i < sb.Length
                Dim ch As Char = sb.Chars(i)
                If ch = "\"c Then
                    Dim j As Integer = i - 1
                    Do While j >= startOffset
                        Select Case sb.Chars(j)
                            Case " "c, "."c
                            Case ":"c, "/"c, "*"c, "?"c, """"c, "<"c, ">"c, "|"c, Is < " "c
                                If Settings.EnvironmentConfiguration.MappedInvalidChar(sb.Chars(j)) <> " "c Then Exit Do
                            Case Else : Exit Do
                        End Select
                        j -= 1
                    Loop
                    ' Resumes at the backslash's new position, so startOffset then moves just past
                    ' it.
                    If j < i - 1 Then
                        sb.Remove(j + 1, i - 1 - j)
                        i = j + 1
                    End If
                    Exit Do
                ElseIf ch = ":"c OrElse ch = "/"c OrElse ch = "*"c OrElse ch = "?"c OrElse ch = """"c OrElse ch = "<"c OrElse ch = ">"c OrElse ch = "|"c OrElse ch <= " "c Then
                    ch = Settings.EnvironmentConfiguration.MappedInvalidChar(ch)
                    ' A mapping of ChrW(0) deletes the character. Continue Do re-examines the same
                    ' index, which now holds the next character.
                    If ch <> ChrW(0) Then
                        sb.Chars(i) = ch
                    Else
                        sb.Remove(i, 1)
                        Continue Do
                    End If
                End If
                i += 1
            Loop
            ' After the last segment, i is at sb.Length, so startOffset goes past the end and the
            ' outer loop stops.
            startOffset = i + 1
        Loop While startOffset < sb.Length

        sb.Append(extension)
        Dim formattedUrl As New Url(sb.ToString)

        ' For virtual files, the generated folder part is kept but the file's own name replaces
        ' the generated name. This is skipped when the only rule is plain text without a field.
        If (KeepVirtualFilename AndAlso [file].IsVirtualFile) Then
            If Me.Rules.Length > 1 Then
                formattedUrl.Location = formattedUrl.Location.Substring(0, formattedUrl.Location.LastIndexOf("\"c) + 1) & [file].Url.FilenameWithoutExtension & extension
            ElseIf Me.Rules.Length = 1 AndAlso Me.Rules(0).Field <> TagCode.None Then
                formattedUrl.Location = formattedUrl.Location.Substring(0, formattedUrl.Location.LastIndexOf("\"c) + 1) & [file].Url.FilenameWithoutExtension & extension
            End If
        End If

        ' The custom mapping runs over the whole location, root included. When the key is a dot,
        ' the extension is cut off first so its dot survives.
        For i As Integer = 0 To Settings.EnvironmentConfiguration.CustomInvalidCharMapping.Length - 1
            Dim ch As Char = Settings.EnvironmentConfiguration.CustomInvalidCharMapping(i).Key
            If formattedUrl.Location.IndexOf(ch) <> -1 Then
                If ch <> "."c Then
                    formattedUrl = formattedUrl.Location.Replace(CStr(ch), Settings.EnvironmentConfiguration.CustomInvalidCharMapping(i).Value)
                Else
                    Dim ext As String = formattedUrl.FilenameExtension
                    formattedUrl = formattedUrl.Location.Substring(0, formattedUrl.Location.Length - ext.Length).Replace(".", Settings.EnvironmentConfiguration.CustomInvalidCharMapping(i).Value) & ext
                End If
            End If
        Next

        ' isTruncated is passed by reference and reports whether the NTFS compliance step
        ' shortened the path.
        Return FileLocation.GetNtfsCompliantUrl(formattedUrl, isTruncated)
    End Function

    Public Function GetFormatedUrlWithDefaultFilename(ByVal file As MediaFile, ByVal defaultFilename As String) As Url
        ' Without a title tag, the default name is returned unformatted. Otherwise rules are
        ' applied with no root and no extension.
        If Not file.TagHasValue(TagCode.Title) Then Return defaultFilename
        Return GetFormatedUrl(FolderLocation.Empty, file, "", -1)
    End Function

    ''' <summary>
    ''' Formats the rules against an empty MediaFile. The count returned through GetFormatedValue's
    ''' last argument is the length of the prefix taken as the root. A zero count yields Empty and
    ''' True. Otherwise the result is whether that folder exists. Any exception while building or
    ''' checking the path yields Empty and False.
    ''' </summary>
    Public Function TryGetRootPath(ByRef rootPath As FolderLocation) As Boolean
        ' standard 1 level folder name naming like "%albumartist% - %album%\" or "%albumartist%\%album%\" etc
        Dim sb As StringBuilder = NamingConvention.formatedValue, length As Integer
        If sb Is Nothing Then
            NamingConvention.formatedValue = New StringBuilder(256)
            sb = NamingConvention.formatedValue
        Else
            sb.Length = 0
        End If
        Me.GetFormatedValue(New MediaFile, True, True, sb, length)
        Try
            If length = 0 Then
                rootPath = FolderLocation.Empty
                Return True
            Else
                rootPath = New FolderLocation(sb.ToString.Substring(0, length))
                Return StorageManager.FolderExists(rootPath)
            End If
        Catch
            rootPath = FolderLocation.Empty
        End Try
        Return False
    End Function
End Class

''' <summary>
''' An alternative rule set that applies only to files its Query matches. Instances sit in a parent
''' convention's Exceptions array and produce the name in place of the parent's rules.
''' </summary>
Friend NotInheritable Class FileNamingException
    Inherits FileNamingConvention

    ''' <summary>
    ''' Read-only, so an exception cannot be retargeted after construction. The parent only calls
    ''' Compare on it.
    ''' </summary>
    Public ReadOnly Query As Query

    Public Sub New(ByVal query As Query, ByVal rules As NamingRule(), ByVal keepVirtualFilename As Boolean)
        Me.Query = query
        Me.Rules = rules
        Me.KeepVirtualFilename = keepVirtualFilename
    End Sub

End Class
End Namespace
