' Value types for folder paths and for file or web addresses, plus comparers and an ordered folder
' collection built on them. FolderLocation holds a folder path that most of its constructors end
' with a backslash, though its members accept either form; Url holds its text exactly as given.
' Widening conversions let strings, Url and FolderLocation stand in for one another, so a
' FolderLocation passed where a Url is expected keeps its text unchanged. Equality depends on the
' route: the FolderLocation = operators ignore one trailing backslash, while Equals, CompareTo and
' the comparers' Equals compare whole strings ignoring case. FolderLocationCollection uses
' IsParentOf and CompareTo to keep nested folders collapsed.
Imports System.Runtime.InteropServices

''' <summary>
''' Location is a public field, so text can be stored without the constructors' trailing-backslash
''' normalisation; members test EndsWith before relying on it.
''' </summary>
Friend Structure FolderLocation
    Implements IComparable(Of FolderLocation), IEquatable(Of FolderLocation)

    Public Location As String

    ''' <summary>
    ''' Environment.SpecialFolder values are passed as the folder number, and
    ''' SuppressUnmanagedCodeSecurity skips the security stack walk on each call.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="SHGetFolderPath", CharSet:=CharSet.Unicode)>
    <Security.SuppressUnmanagedCodeSecurity>
    Private Shared Function SHGetFolderPath(hwndOwner As IntPtr, nFolder As Integer, hToken As IntPtr, dwFlags As Integer, pszPath As Text.StringBuilder) As Integer
    End Function

    Public Shared ReadOnly Empty As New FolderLocation("")
    Private Shared ReadOnly invalidFilenameChars() As Char = IO.Path.GetInvalidFileNameChars

    ''' <summary>
    ''' Non-empty text gets a trailing backslash, so "C:\Music" becomes "C:\Music\"; empty or
    ''' Nothing is kept, so IsEmpty stays true.
    ''' </summary>
    Public Sub New(url As String)
        Location = url
        If Not String.IsNullOrEmpty(Location) AndAlso Not Location.EndsWith("\"c) Then Location &= "\"c
    End Sub

    ''' <summary>
    ''' Takes the Url text through its widening conversion without adding a backslash, so a
    ''' FolderLocation made from a Url, including through CType, can lack the trailing separator.
    ''' </summary>
    Public Sub New(url As Url)
        Location = url
    End Sub

    Public Sub New(path As FolderLocation)
        ' Adds the trailing backslash when the copied FolderLocation lacked it, such as one built
        ' from a Url.
        Location = path
        If Not String.IsNullOrEmpty(Location) AndAlso Not Location.EndsWith("\"c) Then Location &= "\"c
    End Sub

    Public Sub New(folder As Environment.SpecialFolder)
        Dim builder As New Text.StringBuilder(260)
        ' The result code is not checked; only the text in the 260-character buffer is used, and a
        ' backslash is appended only when that text is non-empty.
        SHGetFolderPath(IntPtr.Zero, folder, IntPtr.Zero, 0, builder)
        If builder.Length > 0 AndAlso builder(builder.Length - 1) <> "\"c Then builder.Append("\"c)
        Me.Location = builder.ToString
    End Sub

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return String.IsNullOrEmpty(Location)
        End Get
    End Property

    ''' <summary>
    ''' "C:\Music\" gives "C:\", "\\server\share\" gives "\\server\", and "\\server" alone gives
    ''' "\\server\"; a single leading backslash, or no backslash at all, gives "".
    ''' </summary>
    Public ReadOnly Property RootDevicePath As String
        Get
            'e.g. return "\\?\"
            If IsEmpty Then Return ""
            Dim index As Integer = Location.IndexOf("\"c)
            If index = -1 Then Return ""
            If index = 0 Then
                If Not Location.StartsWith("\\", StringComparison.Ordinal) Then Return ""
                index = Location.IndexOf("\"c, 2)
                If index = -1 Then Return Location & "\"
                Return Location.Substring(0, index + 1)
            End If
            Return Location.Substring(0, index + 1)
        End Get
    End Property

    Public ReadOnly Property RootFolderPath As String
        Get
            '	"\" starts at the current drive or network folder
            'e.g. return "C:\"
            'e.g. return "\\server\folder\"
            '	"d:\" starts at the current device path
            'e.g. return "d:\"
            'e.g. return "\\?\d:\"
            Return Win32.NativeIO.Path.GetPathRoot(Location)
        End Get
    End Property

    ''' <summary>
    ''' The Url keeps the folder text unchanged, trailing backslash included.
    ''' </summary>
    Public ReadOnly Property Url As Url
        Get
            Return New Url(Location)
        End Get
    End Property

    Public Property Name As String
        Get
            If IsEmpty Then Return ""
            ' Searching backward from the second-to-last character skips a trailing backslash:
            ' "C:\Music\Rock\" finds the separator at index 8 and returns Substring(9, 4) =
            ' "Rock", and "C:\Music\Rock" gives the same.
            Dim index As Integer = Location.LastIndexOf("\"c, Location.Length - 2)
            If index = -1 Then Return If(Location.EndsWith("\"c), Location.Substring(0, Location.Length - 1), Location)
            Return Location.Substring(index + 1, Location.Length - index - (If(Location.EndsWith("\"c), 2, 1)))
        End Get
        Set(value As String)
            If IsEmpty Then
                Location = value
                Exit Property
            End If
            ' Math.Max keeps the start index valid for a one-character location. The last segment
            ' is replaced without a trailing backslash, so "C:\Music\Rock\" set to "Jazz" becomes
            ' "C:\Music\Jazz".
            Dim index As Integer = Location.LastIndexOf("\"c, Math.Max(0, Location.Length - 2))
            If index = -1 Then
                Location = value
            Else
                Location = Location.Substring(0, index + 1) & value
            End If
        End Set
    End Property

    Public ReadOnly Property LocalPath As String
        Get
            If String.IsNullOrEmpty(Location) Then Return ""
            ' Everything after the first backslash: "C:\Music\Rock\" gives "Music\Rock\", and
            ' "\\server\share\" gives "\server\share\".
            Dim index As Integer = Location.IndexOf("\"c)
            If index = -1 Then Return ""
            Return Location.Substring(index + 1)
        End Get
    End Property

    Public ReadOnly Property ParentPath As FolderLocation
        Get
            If IsEmpty Then Return Empty
            ' An index below 2 means a root such as "C:\" and yields Empty; otherwise the cut goes
            ' back through the constructor, so "C:\Music\" gives "C:" and then "C:\".
            Dim index As Integer = Location.LastIndexOf("\"c, Location.Length - 2)
            If index < 2 Then Return Empty
            Return New FolderLocation(Location.Substring(0, index))
        End Get
    End Property

    Default Public ReadOnly Property RelativePath(relativeTo As FolderLocation) As FolderLocation
        Get
            If IsEmpty Then Return Empty
            If relativeTo.IsEmpty Then Return New FolderLocation(Location)
            ' The boundary test lets "C:\Music" prefix "C:\Music\Rock\" but not "C:\Musical\":
            ' relativeTo must end in a backslash, match the full length, or be followed in
            ' Location by a backslash.
            If Location.StartsWith(relativeTo.Location, StringComparison.OrdinalIgnoreCase) AndAlso (relativeTo.Location.EndsWith("\"c) OrElse relativeTo.Location.Length = Location.Length OrElse Location.Chars(relativeTo.Location.Length) = "\"c) Then
                ' Equal text has no relative part; otherwise the prefix and its separator are
                ' removed, so "C:\Music\Rock\" against "C:\Music" or "C:\Music\" gives "Rock\".
                If relativeTo.Location.Length = Location.Length Then Return Empty
                If relativeTo.Location.EndsWith("\"c) Then
                    Return New FolderLocation(Location.Substring(relativeTo.Location.Length))
                Else
                    Return New FolderLocation(Location.Substring(relativeTo.Location.Length + 1))
                End If
            End If
            ' Sibling case: parent is relativeTo cut at its last backslash, so "C:\Music\Rock\"
            ' against "C:\Music\Pop" gives "..\Rock\", while against "C:\Music\Pop\" the parent is
            ' "C:\Music\Pop" and the path is returned unchanged. At most one "..\" level is
            ' produced.
            Dim index As Integer = relativeTo.Location.LastIndexOf("\"c)
            If index = -1 Then Return New FolderLocation(Location)
            Dim parent As String = relativeTo.Location.Substring(0, index)
            If Location.StartsWith(parent, StringComparison.OrdinalIgnoreCase) Then
                Return New FolderLocation("..\" & Location.Substring(parent.Length + 1))
            End If
            Return New FolderLocation(Location)
        End Get
    End Property

    ''' <summary>
    ''' Both sides are compared as if ending in a backslash, so "C:\Music\Rock" is a child of
    ''' "C:\Music" but "C:\Musical" is not; a path equal to the argument, ignoring case, also
    ''' counts.
    ''' </summary>
    Public Function IsChildOf(path As FolderLocation) As Boolean
        If String.IsNullOrEmpty(Location) Then Return False
        If Location.EndsWith("\"c) Then
            If path.Location.EndsWith("\"c) Then
                Return Location.StartsWith(path.Location, StringComparison.OrdinalIgnoreCase)
            Else
                Return Location.StartsWith(path.Location & "\", StringComparison.OrdinalIgnoreCase)
            End If
        Else
            If path.Location.EndsWith("\"c) Then
                Return (Location & "\").StartsWith(path.Location, StringComparison.OrdinalIgnoreCase)
            Else
                Return (Location & "\").StartsWith(path.Location & "\", StringComparison.OrdinalIgnoreCase)
            End If
        End If
    End Function

    ''' <summary>
    ''' An equal url counts only if it also ends in a backslash: "C:\Music\" is a parent of
    ''' "C:\Music\" but not of "C:\Music". FolderLocationCollection.Add reaches this through the
    ''' FolderLocation-to-Url conversion.
    ''' </summary>
    Public Function IsParentOf(url As Url) As Boolean
        If String.IsNullOrEmpty(Location) OrElse url.IsEmpty Then Return False
        If Location.EndsWith("\"c) Then
            Return url.Location.StartsWith(Location, StringComparison.OrdinalIgnoreCase)
        Else
            Return url.Location.StartsWith(Location & "\", StringComparison.OrdinalIgnoreCase)
        End If
    End Function

    Public Function IsPathRooted() As Boolean
        Return IsPathRooted(Location)
    End Function

    Public Shared Function IsPathRooted(location As String) As Boolean
        ' Purely textual: "C:" is rooted, and "Rock\a.mp3" and any text shorter than two
        ' characters is not.
        If location Is Nothing OrElse location.Length < 2 Then Return False
        If location.Chars(0) = "\"c OrElse location.Chars(0) = "/"c OrElse location.Chars(1) = ":"c Then Return True
        If location.StartsWith("file://", StringComparison.OrdinalIgnoreCase) Then Return True
        Return False
    End Function

    Public Function IsRootFolder() As Boolean
        If IsEmpty Then Return False
        ' The first backslash at or after index 2 must be the last character: "C:\", "\\server\"
        ' and "\\?\" qualify, "C:\Music\" does not, and "C:" gives -1 and does not.
        Return (Location.IndexOf("\"c, 2) = Location.Length - 1)
    End Function

    Public Shared Function IsValidName(name As String) As Boolean
        Return Not String.IsNullOrEmpty(name) AndAlso name.IndexOfAny(invalidFilenameChars) = -1
    End Function

    Public Sub AppendFolderName(folderName As String)
        ' On an empty location folderName becomes the whole path. Win32.NativeIO.Path.Combine
        ' always receives a base ending in a backslash, and the trailing backslash is restored
        ' afterwards.
        If String.IsNullOrEmpty(Location) Then
            Location = folderName
        ElseIf Location.EndsWith("\"c) Then
            Location = Win32.NativeIO.Path.Combine(Location, folderName)
        Else
            Location = Win32.NativeIO.Path.Combine(Location & "\", folderName)
        End If
        If Not Location.EndsWith("\"c) Then Location &= "\"c
    End Sub

    Public Shared Function BuildPath(path As String, folderName As String) As FolderLocation
        ' An empty folderName returns the path as a folder; otherwise folderName is joined under
        ' it, and the constructor then ensures the trailing backslash.
        If path.EndsWith("\"c) Then
            If String.IsNullOrEmpty(folderName) Then
                Return New FolderLocation(path)
            Else
                Return New FolderLocation(Win32.NativeIO.Path.Combine(path, folderName))
            End If
        Else
            If String.IsNullOrEmpty(folderName) Then
                Return New FolderLocation(path & "\")
            Else
                Return New FolderLocation(Win32.NativeIO.Path.Combine(path & "\", folderName))
            End If
        End If
    End Function

    Public Shared Function BuildPath(path As ContentLocation, folderName As String) As FolderLocation
        ' The content location's Url text serves as the base path.
        Return BuildPath(path.Url.Location, folderName)
    End Function

    Public Shared Function BuildPath(path As FolderLocation, folderName As String) As FolderLocation
        ' As in the string overload, except an empty base yields folderName alone; path reaches
        ' Combine and & through its String conversion.
        If path.IsEmpty Then Return New FolderLocation(folderName)
        If path.Location.EndsWith("\"c) Then
            If String.IsNullOrEmpty(folderName) Then
                Return New FolderLocation(path)
            Else
                Return New FolderLocation(Win32.NativeIO.Path.Combine(path, folderName))
            End If
        Else
            If String.IsNullOrEmpty(folderName) Then
                Return New FolderLocation(path & "\")
            Else
                Return New FolderLocation(Win32.NativeIO.Path.Combine(path & "\", folderName))
            End If
        End If
    End Function

    Public Shared Function BuildPath(path As FolderLocation, folderName As String, subFolderName As String) As FolderLocation
        ' The inner string overload treats folderName as the base, producing folderName and
        ' subFolderName joined with a trailing backslash, which is then built under path.
        Return BuildPath(path, CStr(BuildPath(folderName, subFolderName)))
    End Function

    Public Shared Function GetSpecialFolder(folder As Environment.SpecialFolder) As String
        Dim builder As New Text.StringBuilder(260)
        SHGetFolderPath(IntPtr.Zero, folder, IntPtr.Zero, 0, builder)
        ' Unlike the SpecialFolder constructor, a backslash is added only after a colon, so a bare
        ' "C:" becomes "C:\" while ordinary folders come back without one.
        If builder.Length > 0 AndAlso builder(builder.Length - 1) = ":"c Then builder.Append("\"c)
        Return builder.ToString
    End Function

    Public Shared Function GetLocalFolderName(path As String) As String
        Dim builder As New Text.StringBuilder(path)
        ' The mapping pass runs only if an invalid character is present; it then maps every
        ' character at or below a space, ordinary spaces included, and leaves backslashes alone.
        If path.IndexOfAny(invalidFilenameChars) <> -1 Then
            For i As Integer = 0 To builder.Length - 1
                Dim c As Char = builder.Chars(i)
                If c = ":"c OrElse c = "/"c OrElse c = "*"c OrElse c = "?"c OrElse c = """"c OrElse c = "<"c OrElse c = ">"c OrElse c = "|"c OrElse c <= " "c Then
                    builder.Chars(i) = FileLocation.GetMappedInvalidChar(c)
                End If
            Next
        End If
        ' Leading and trailing spaces and dots are trimmed: " ..Rock. " gives "Rock", and text
        ' made only of spaces and dots gives an empty string because e ends below s.
        Dim s As Integer = 0
        While s < builder.Length AndAlso (builder.Chars(s) = " "c OrElse builder.Chars(s) = "."c)
            s += 1
        End While
        Dim e As Integer = builder.Length - 1
        While e >= s AndAlso (builder.Chars(e) = " "c OrElse builder.Chars(e) = "."c)
            e -= 1
        End While
        Return builder.ToString(s, e + 1 - s)
    End Function

    Public Overrides Function ToString() As String
        Return Location
    End Function

    Public Overloads Function ToString(trimWithEllipsis As Boolean) As String
        If Location Is Nothing Then Return ""
        If Not trimWithEllipsis OrElse Location.Length < 5 Then Return Location
        ' When the last separator before the final name is the first or second backslash, nothing
        ' can be elided. "C:\Music\Rock\Live\" becomes "C:\Music\...\Live\"; "C:\ab\cd\ef\" would
        ' grow from 12 to 13 characters and is kept whole.
        Dim lastSeparator As Integer
        If Not Location.EndsWith("\"c) Then
            lastSeparator = Location.LastIndexOf("\"c)
        Else
            lastSeparator = Location.LastIndexOf("\"c, Location.Length - 2)
        End If
        If lastSeparator = -1 Then Return Location
        Dim firstSeparator As Integer = Location.IndexOf("\"c)
        If firstSeparator = lastSeparator Then Return Location
        firstSeparator = Location.IndexOf("\"c, firstSeparator + 1)
        If firstSeparator = lastSeparator Then Return Location
        Dim trimmedLocation As String = Location.Substring(0, firstSeparator + 1) & "..." & Location.Substring(lastSeparator)
        If trimmedLocation.Length < Location.Length Then Return trimmedLocation
        Return Location
    End Function

    '	Comparing

    Public Shared Widening Operator CType(path As String) As FolderLocation
        ' The string passes through the constructor, so "C:\Music" becomes "C:\Music\".
        Return New FolderLocation(path)
    End Operator

    Public Shared Widening Operator CType(path As FolderLocation) As String
        ' Returns the raw field, which is Nothing for a default FolderLocation.
        Return path.Location
    End Operator

    Public Shared Widening Operator CType(url As Url) As FolderLocation
        Return New FolderLocation(url)
    End Operator

    Public Shared Widening Operator CType(url As FolderLocation) As Url
        Return New Url(url.ToString)
    End Operator

    Public Shared Operator =(url1 As FolderLocation, url2 As FolderLocation) As Boolean
        ' Empty equals only empty. Otherwise one trailing backslash on either side is ignored, so
        ' "C:\Music" = "C:\Music\" is True, while the String overloads below compare raw text and
        ' treat them as different.
        If url1.IsEmpty OrElse url2.IsEmpty Then Return (url1.IsEmpty AndAlso url2.IsEmpty)
        Dim path1ContainsFiles As Boolean = url1.Location.EndsWith("\"c)
        Dim path2ContainsFiles As Boolean = url2.Location.EndsWith("\"c)
        If path1ContainsFiles AndAlso path2ContainsFiles Then Return (String.Compare(url1.Location, url2.Location, StringComparison.OrdinalIgnoreCase) = 0)
        If path1ContainsFiles Then Return (String.Compare(url1.Location.Substring(0, url1.Location.Length - 1), url2.Location, StringComparison.OrdinalIgnoreCase) = 0)
        If path2ContainsFiles Then Return (String.Compare(url1.Location, url2.Location.Substring(0, url2.Location.Length - 1), StringComparison.OrdinalIgnoreCase) = 0)
        Return (String.Compare(url1.Location, url2.Location, StringComparison.OrdinalIgnoreCase) = 0)
    End Operator

    Public Shared Operator =(url1 As String, url2 As FolderLocation) As Boolean
        Return (String.Compare(url1, url2.Location, StringComparison.OrdinalIgnoreCase) = 0)
    End Operator

    Public Shared Operator =(url1 As FolderLocation, url2 As String) As Boolean
        Return (String.Compare(url1.Location, url2, StringComparison.OrdinalIgnoreCase) = 0)
    End Operator

    Public Shared Operator =(url1 As Url, url2 As FolderLocation) As Boolean
        ' Same rule as the FolderLocation pair: empty matches only empty, and one trailing
        ' backslash on either side is ignored.
        If url1.IsEmpty OrElse url2.IsEmpty Then Return (url1.IsEmpty AndAlso url2.IsEmpty)
        Dim path1ContainsFiles As Boolean = url1.Location.EndsWith("\"c)
        Dim path2ContainsFiles As Boolean = url2.Location.EndsWith("\"c)
        If path1ContainsFiles AndAlso path2ContainsFiles Then Return (String.Compare(url1.Location, url2.Location, StringComparison.OrdinalIgnoreCase) = 0)
        If path1ContainsFiles Then Return (String.Compare(url1.Location.Substring(0, url1.Location.Length - 1), url2.Location, StringComparison.OrdinalIgnoreCase) = 0)
        If path2ContainsFiles Then Return (String.Compare(url1.Location, url2.Location.Substring(0, url2.Location.Length - 1), StringComparison.OrdinalIgnoreCase) = 0)
        Return (String.Compare(url1.Location, url2.Location, StringComparison.OrdinalIgnoreCase) = 0)
    End Operator

    ''' <summary>
    ''' The same as the reversed overload, with its trailing-separator allowance.
    ''' </summary>
    Public Shared Operator =(url1 As FolderLocation, url2 As Url) As Boolean
        Return (url2 = url1)
    End Operator

    Public Shared Operator <>(url1 As FolderLocation, url2 As FolderLocation) As Boolean
        ' Each <> negates the matching = overload and inherits its trailing-backslash handling.
        Return Not (url1 = url2)
    End Operator

    Public Shared Operator <>(url1 As String, url2 As FolderLocation) As Boolean
        Return Not (url1 = url2)
    End Operator

    Public Shared Operator <>(url1 As FolderLocation, url2 As String) As Boolean
        Return Not (url1 = url2)
    End Operator

    Public Shared Operator <>(url1 As Url, url2 As FolderLocation) As Boolean
        Return Not (url1 = url2)
    End Operator

    Public Shared Operator <>(url1 As FolderLocation, url2 As Url) As Boolean
        Return Not (url1 = url2)
    End Operator

    Public Shared Operator &(url1 As FolderLocation, url2 As String) As String
        ' Concatenation yields a plain String, so no backslash is added.
        Return url1.Location & url2
    End Operator

    Public Shared Operator &(url1 As String, url2 As FolderLocation) As String
        Return url1 & url2.Location
    End Operator

    Public Function CompareTo(url As FolderLocation) As Integer Implements IComparable(Of FolderLocation).CompareTo
        ' Ordinal ignore-case order on the raw text; FolderLocationCollection.Add relies on this
        ' order, not on FolderLocationComparer.Compare.
        Return String.Compare(Location, url.Location, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Overloads Function Equals(url As FolderLocation) As Boolean Implements IEquatable(Of FolderLocation).Equals
        ' Whole strings ignoring case, so unlike the = operator "C:\Music" and "C:\Music\" differ;
        ' List lookups in FolderLocationCollection go through this method.
        Return (String.Compare(Location, url.Location, StringComparison.OrdinalIgnoreCase) = 0)
    End Function

End Structure

''' <summary>
''' Equals and GetHashCode agree on ordinal ignore-case text, which suits set and dictionary keys;
''' Compare orders through Win32.StrCmpLogicalW, not the structure's CompareTo.
''' </summary>
Friend Class FolderLocationComparer
    Implements Generic.IEqualityComparer(Of FolderLocation), Generic.IComparer(Of FolderLocation)

    Public Shared ReadOnly OrdinalIgnoreCase As New FolderLocationComparer

    Public Overloads Function Equals(url1 As FolderLocation, url2 As FolderLocation) As Boolean Implements Generic.IEqualityComparer(Of FolderLocation).Equals
        Return (String.Compare(url1.Location, url2.Location, StringComparison.OrdinalIgnoreCase) = 0)
    End Function

    Public Overloads Function GetHashCode(url As FolderLocation) As Integer Implements Generic.IEqualityComparer(Of FolderLocation).GetHashCode
        Return StringComparer.OrdinalIgnoreCase.GetHashCode(url.Location)
    End Function

    Public Overloads Function Compare(url1 As FolderLocation, url2 As FolderLocation) As Integer Implements Generic.IComparer(Of FolderLocation).Compare
        Return Win32.StrCmpLogicalW(url1.Location, url2.Location)
    End Function

End Class

''' <summary>
''' With distinctPathsOnly on, entries that arrive through Add or AddRange leave no folder inside
''' another, kept in descending CompareTo order.
''' </summary>
Friend Class FolderLocationCollection
    Implements Generic.IEnumerable(Of FolderLocation)

    ''' <summary>
    ''' Only the Boolean constructor can turn this off. The copying constructors keep it on but fill
    ''' the list directly, so nesting and order are not enforced on that initial content.
    ''' </summary>
    Private distinctPathsOnly As Boolean = True
    Private list As New Generic.List(Of FolderLocation)

    Public Sub New()
    End Sub

    Public Sub New(distinctPathsOnly As Boolean)
        Me.distinctPathsOnly = distinctPathsOnly
    End Sub

    Public Sub New(values As Generic.List(Of FolderLocation))
        If values IsNot Nothing Then list = New Generic.List(Of FolderLocation)(values)
    End Sub

    Public Sub New(values As Generic.List(Of Url))
        If values IsNot Nothing Then
            For Each url In values
                ' The widening conversion adds no trailing backslash.
                list.Add(CType(url, FolderLocation))
            Next
        End If
    End Sub

    Public Sub New(values As FolderLocationCollection)
        ' Copies entries only; the source's distinctPathsOnly setting is not carried over.
        For Each path As FolderLocation In values.list
            list.Add(path)
        Next
    End Sub

    Default Public Property Path(index As Integer) As FolderLocation
        Get
            Return list(index)
        End Get
        Set(value As FolderLocation)
            ' Writes straight into the list, skipping Add's nesting and order rules.
            list(index) = value
        End Set
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return list.Count
        End Get
    End Property

    Public Sub Clear()
        list.Clear()
    End Sub

    ''' <summary>
    ''' With distinctPathsOnly, a path inside an existing entry, or equal to it ignoring case, is
    ''' dropped. A path that contains existing entries replaces the first such entry, and the others
    ''' are removed. Otherwise the
    ''' path is inserted before the first entry that sorts lower by ordinal ignore-case comparison,
    ''' or appended at the end.
    ''' </summary>
    Public Sub Add(path As FolderLocation)
        If distinctPathsOnly = False Then
            list.Add(path)
            Exit Sub
        End If

        Dim added As Boolean = False
        ' With entries "C:\C\" and "C:\A\": "C:\A\Rock\" is dropped at i = 1 because "C:\A\"
        ' contains it, while "C:\B\" relates to neither, sorts above "C:\A\" and is inserted at
        ' index 1.
        For i As Integer = 0 To list.Count - 1
            If list(i).IsParentOf(path) Then
                added = True
                Exit For
            ElseIf path.IsParentOf(list(i)) Then
                added = True
                list(i) = path
                ' Walks backward so each RemoveAt leaves unchecked indexes in place; entries
                ' before i were already found to be neither parents nor children of path.
                For j As Integer = list.Count - 1 To i + 1 Step -1
                    If path.IsParentOf(list(j)) Then list.RemoveAt(j)
                Next
                Exit For
            ElseIf path.CompareTo(list(i)) > 0 Then
                added = True
                list.Insert(i, path)
                Exit For
            End If
        Next
        ' Reached for an empty list, or when path sorts at or below every entry and relates to
        ' none.
        If Not added Then list.Add(path)
    End Sub

    Public Sub AddRange(values As Generic.IEnumerable(Of FolderLocation))
        ' Without filtering the sequence is appended as given; otherwise each value goes through
        ' Add.
        If distinctPathsOnly = False Then
            list.AddRange(values)
            Exit Sub
        End If

        For Each path As FolderLocation In values
            Add(path)
        Next
    End Sub

    Public Function Contains(path As FolderLocation) As Boolean
        ' Matches through Equals, so a difference in trailing backslash is a miss; Remove behaves
        ' the same.
        Return list.Contains(path)
    End Function

    Public Sub Remove(path As FolderLocation)
        list.Remove(path)
    End Sub

    Public Sub RemoveAt(index As Integer)
        list.RemoveAt(index)
    End Sub

    Public Function GetValues() As Generic.List(Of FolderLocation)
        ' Returns the internal list itself, so changes made through it skip Add's rules and show
        ' up here.
        Return list
    End Function

    Public Function GetEnumerator() As Generic.IEnumerator(Of FolderLocation) Implements Generic.IEnumerable(Of FolderLocation).GetEnumerator
        Return list.GetEnumerator
    End Function

    Private Function GetEnumeratorBase() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
        Return list.GetEnumerator
    End Function

    Public NotOverridable Overrides Function ToString() As String
        If list.Count = 0 Then
            Return ""
        ElseIf list.Count = 1 Then
            Dim path As FolderLocation = list(0)
            Return path.ToString
        Else
            ' Each entry is prefixed with "; " and the first two characters are removed at the
            ' end.
            Dim s As String = ""
            For Each path As FolderLocation In list
                s &= "; " & path.ToString
            Next
            Return s.Substring(2)
        End If
    End Function

End Class

Friend Structure FolderMapping
    Public FromFolderPath As FolderLocation
    Public ToFolderPath As FolderLocation

    Public Sub New(fromFolderPath As FolderLocation, toFolderPath As FolderLocation)
        Me.FromFolderPath = fromFolderPath
        Me.ToFolderPath = toFolderPath
    End Sub

End Structure

''' <summary>
''' Every field except Url is ReadOnly and set only by the second constructor, so a parameterless
''' instance keeps default dates, zero length and no attributes.
''' </summary>
Friend Class DirectoryFileInfo
    Public Url As Url
    Public ReadOnly CreationDate As DateTime
    Public ReadOnly DateModified As DateTime
    Public ReadOnly Attributes As IO.FileAttributes
    Public ReadOnly Length As Long

    Public Sub New()
    End Sub

    Public Sub New(url As Url, creationDate As DateTime, dateModified As DateTime, length As Long, attributes As IO.FileAttributes)
        Me.Url = url
        Me.CreationDate = creationDate
        Me.DateModified = dateModified
        Me.Length = length
        Me.Attributes = attributes
    End Sub

End Class

Friend Class CheckedFolder
    Public Path As FolderLocation
    Public Checked As Boolean

    Public Sub New(path As FolderLocation, checked As Boolean)
        Me.Path = path
        Me.Checked = checked
    End Sub

End Class

''' <summary>
''' No constructor normalises the text; Scheme decides from its shape alone whether it is a local
''' path or a web address.
''' </summary>
Friend Structure Url
    Implements IComparable(Of Url), IEquatable(Of Url)

    Public Location As String
    Public Shared ReadOnly Empty As New Url(String.Empty)
    ''' <summary>
    ''' The shared constructor fills this with the platform's invalid path characters plus "*", "?"
    ''' and "/"; IsWellFormed tests file paths against it.
    ''' </summary>
    Private Shared ReadOnly invalidPathChars() As Char
    Private Shared ReadOnly invalidFilenameChars() As Char = IO.Path.GetInvalidFileNameChars

    Shared Sub New()
        Dim list As New Generic.List(Of Char)(IO.Path.GetInvalidPathChars)
        list.AddRange(New Char() {"*"c, "?"c, "/"c})
        invalidPathChars = list.ToArray
    End Sub

    Public Sub New(url As String)
        Me.Location = url
    End Sub

    Public Sub New(uri As Uri)
        ' OriginalString keeps the text as given to the Uri rather than its escaped form.
        Me.Location = uri.OriginalString
    End Sub

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return (String.IsNullOrEmpty(Location))
        End Get
    End Property

    Public ReadOnly Property IsWellFormed As Boolean
        Get
            ' A forward slash makes a file path ill-formed, so "C:/Music/a.mp3" fails; web
            ' addresses must be absolute URIs, and Unknown is never well formed.
            Select Case Scheme
                Case UrlScheme.File
                    'path length not validated
                    Return (Location.IndexOfAny(invalidPathChars) = -1)
                Case UrlScheme.Web
                    Return (Uri.IsWellFormedUriString(Location, UriKind.Absolute))
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Public ReadOnly Property Scheme As UrlScheme
        Get
            If Location Is Nothing OrElse Location.Length < 2 Then Return UrlScheme.Unknown
            If Location.Chars(1) = ":"c OrElse Location.Chars(0) = "\"c Then Return UrlScheme.File
            If Location.IndexOf("://", StringComparison.Ordinal) <> -1 Then Return UrlScheme.Web
            Return UrlScheme.File
        End Get
    End Property

    Public ReadOnly Property Host As String
        Get
            If IsEmpty Then Return Nothing
            Dim parsed As Uri = Nothing
            ' Nothing unless the text parses as an absolute URI.
            If Not Uri.TryCreate(Location, UriKind.Absolute, parsed) Then Return Nothing
            Return parsed.Host
        End Get
    End Property

    Public ReadOnly Property RootFolderPath As String
        Get
            Return Win32.NativeIO.Path.GetPathRoot(Location)
        End Get
    End Property

    Public Property FolderPath As FolderLocation
        Get
            If Location Is Nothing Then Return FolderLocation.Empty
            ' "C:\Music\a.mp3" gives "C:\Music\"; the With initialiser sets the field directly
            ' because the cut already ends in a backslash. No backslash gives Empty, and one at
            ' index 0 or 1 makes the whole location the folder.
            Dim lastSeparator As Integer = Location.LastIndexOf("\"c)
            If lastSeparator < 2 Then
                If lastSeparator = -1 Then
                    Return FolderLocation.Empty
                Else
                    Return New FolderLocation(Location)
                End If
            End If
            Return New FolderLocation With {.Location = Location.Substring(0, lastSeparator + 1)}
        End Get
        Set(value As FolderLocation)
            ' Only file locations can move; the new folder text becomes the exception message. The
            ' name after the last backslash is kept, so "C:\Old\a.mp3" set to "D:\New" becomes
            ' "D:\New\a.mp3".
            If Scheme <> UrlScheme.File Then Throw New InvalidOperationException(value)
            Dim filename As String = Location.Substring(Location.LastIndexOf("\"c) + 1)
            If value.Location.EndsWith("\"c) Then
                Location = value & filename
            Else
                Location = value & "\" & filename
            End If
        End Set
    End Property

    Public Property Filename As String
        Get
            If Location Is Nothing Then Return ""
            Return Location.Substring(Location.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
        End Get
        Set(value As String)
            ' A location without a folder part is replaced by the name; otherwise the name is
            ' combined with the current folder.
            If FolderPath.IsEmpty Then
                Location = value
            Else
                Location = Win32.NativeIO.Path.Combine(FolderPath, value)
            End If
        End Set
    End Property

    Public ReadOnly Property FilenameWithoutExtension As String
        Get
            If Location Is Nothing Then Return ""
            Dim fileStart As Integer = Location.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1
            ' A last dot before the name's start, or none at all, makes the length negative:
            ' "C:\My.Music\track" gives "track", while "C:\a\song.mp3" gives "song".
            Dim fileNameLength As Integer = Location.LastIndexOf("."c) - fileStart
            If fileNameLength < 0 Then Return Location.Substring(fileStart)
            Return Location.Substring(fileStart, fileNameLength)
        End Get
    End Property

    Public Property FilenameExtension As String
        Get
            If Location Is Nothing Then Return ""
            Dim index As Integer = Location.LastIndexOf("."c)
            ' The extension includes its dot and is "" when the last dot belongs to a folder, as
            ' in "C:\My.Music\track".
            If index = -1 OrElse index < Location.LastIndexOfAny(New Char() {"\"c, "/"c}) Then Return ""
            Return Location.Substring(index)
        End Get
        Set(value As String)
            ' Removes as many trailing characters as Win32.NativeIO.Path.GetExtension reports,
            ' then appends value, adding a dot when it has none.
            If value.StartsWith(".") Then
                Location = Location.Substring(0, Location.Length - Win32.NativeIO.Path.GetExtension(Location).Length) & value
            Else
                Location = Location.Substring(0, Location.Length - Win32.NativeIO.Path.GetExtension(Location).Length) & "." & value
            End If
        End Set
    End Property

    ''' <summary>
    ''' On any failure, result is Url.Empty and the return is False. Relative locations are resolved
    ''' against baseUri. File results become unescaped local paths in the program's form, and Web results become unescaped
    ''' absolute addresses.
    ''' </summary>
    Public Shared Function TryParse(location As String, baseUri As Uri, ByRef result As Url) As Boolean
        Dim parsed As Uri = Nothing
        If Not Uri.TryCreate(location, UriKind.RelativeOrAbsolute, parsed) Then
            result = Url.Empty
            Return False
        End If
        If Not parsed.IsAbsoluteUri Then
            If Not Uri.TryCreate(baseUri, parsed, parsed) Then
                result = Url.Empty
                Return False
            End If
            If parsed.IsFile Then
                result = New Url(Win32.NativeIO.FromSystemPath(Uri.UnescapeDataString(parsed.LocalPath)))
                Return True
            End If
        End If
        If parsed.IsFile Then
            result = New Url(Win32.NativeIO.FromSystemPath(parsed.LocalPath))
        Else
            result = New Url(Uri.UnescapeDataString(parsed.AbsoluteUri))
        End If
        Return True
    End Function

    Public Shared Function IsValidName(name As String) As Boolean
        Return Not String.IsNullOrEmpty(name) AndAlso name.IndexOfAny(invalidFilenameChars) = -1
    End Function

    Public ReadOnly Property IsUrlRooted As Boolean
        Get
            Return FolderLocation.IsPathRooted(Location)
        End Get
    End Property

    Public Shared Function BuildUrl(address As String, path As String) As Url
        If address.EndsWith("/") Then Return New Url(address & path)
        Return New Url(address & "/" & path)
    End Function

    Default Public ReadOnly Property RelativeUrl(basePath As FolderLocation) As Url
        Get
            ' The base gets a trailing backslash first, so only whole folder names match:
            ' "C:\Music\Rock\a.mp3" against "C:\Music" gives "Rock\a.mp3", and against "C:\Mus" it
            ' returns the location unchanged.
            Dim folderPath As String = CStr(basePath)
            If Not folderPath.EndsWith("\"c) Then folderPath &= "\"c
            If String.IsNullOrEmpty(Location) Then
                Return Url.Empty
            End If
            If Location.StartsWith(folderPath, StringComparison.OrdinalIgnoreCase) Then
                If folderPath.Length = Location.Length Then
                    Return Url.Empty
                Else
                    Return New Url(Location.Substring(folderPath.Length))
                End If
            Else
                Return New Url(Location)
            End If
        End Get
    End Property

    Default Public ReadOnly Property RelativeUrl(level As Integer) As Url
        Get
            ' Each backslash found scanning backward adds one to level until it is above zero.
            ' Level 0 keeps "a.mp3" of "C:\Music\Rock\a.mp3", level -1 keeps "Rock\a.mp3". A
            ' positive level or no backslash returns the whole text; if backslashes run out first,
            ' the text after the leftmost one found is returned.
            Dim index As Integer = Location.Length - 1
            Do Until level > 0
                Dim nextIndex As Integer = Location.LastIndexOf("\"c, index)
                If nextIndex = -1 Then Exit Do
                level += 1
                index = nextIndex - 1
            Loop
            If index = Location.Length - 1 Then Return New Url(Location)
            Return CType(Location.Substring(index + 2, Location.Length - index - 2), Url)
        End Get
    End Property

    Public Function ToUri() As Uri
        Dim parsed As Uri = Nothing
        ' TryCreate leaves the result Nothing when the text is not an absolute URI.
        Uri.TryCreate(Location, UriKind.Absolute, parsed)
        Return parsed
    End Function

    Public Overrides Function ToString() As String
        If Location Is Nothing Then Return ""
        Return Location
    End Function

    '	Comparing

    Public Shared Widening Operator CType(url As String) As Url
        Return New Url(url)
    End Operator

    Public Shared Widening Operator CType(url As Url) As String
        ' Returns the raw field, Nothing for a default Url, while ToString turns that into "".
        Return url.Location
    End Operator

    Public Shared Operator =(url1 As Url, url2 As Url) As Boolean
        ' Whole-text ordinal ignore-case, without FolderLocation's trailing-backslash allowance,
        ' matching Equals, CompareTo and UrlComparer.
        Return (String.Compare(url1.Location, url2.Location, StringComparison.OrdinalIgnoreCase) = 0)
    End Operator

    Public Shared Operator =(url1 As String, url2 As Url) As Boolean
        Return (String.Compare(url1, url2.Location, StringComparison.OrdinalIgnoreCase) = 0)
    End Operator

    Public Shared Operator =(url1 As Url, url2 As String) As Boolean
        Return (String.Compare(url1.Location, url2, StringComparison.OrdinalIgnoreCase) = 0)
    End Operator

    Public Shared Operator <>(url1 As Url, url2 As Url) As Boolean
        Return Not (url1 = url2)
    End Operator

    Public Shared Operator <>(url1 As String, url2 As Url) As Boolean
        Return Not (url1 = url2)
    End Operator

    Public Shared Operator <>(url1 As Url, url2 As String) As Boolean
        Return Not (url1 = url2)
    End Operator

    Public Shared Operator &(url1 As Url, url2 As String) As String
        Return url1.Location & url2
    End Operator

    Public Shared Operator &(url1 As String, url2 As Url) As String
        Return url1 & url2.Location
    End Operator

    Public Function CompareTo(url As Url) As Integer Implements IComparable(Of Url).CompareTo
        Return String.Compare(Location, url.Location, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Overloads Function Equals(url As Url) As Boolean Implements IEquatable(Of Url).Equals
        Return (String.Compare(Location, url.Location, StringComparison.OrdinalIgnoreCase) = 0)
    End Function

End Structure

''' <summary>
''' All three members use ordinal ignore-case on the raw text, so its order agrees with
''' Url.CompareTo, unlike FolderLocationComparer.Compare.
''' </summary>
Friend Class UrlComparer
    Implements Generic.IEqualityComparer(Of Url), Generic.IComparer(Of Url)

    Public Shared ReadOnly OrdinalIgnoreCase As New UrlComparer

    Public Overloads Function Equals(url1 As Url, url2 As Url) As Boolean Implements Generic.IEqualityComparer(Of Url).Equals
        Return (String.Compare(url1.Location, url2.Location, StringComparison.OrdinalIgnoreCase) = 0)
    End Function

    Public Overloads Function GetHashCode(url As Url) As Integer Implements Generic.IEqualityComparer(Of Url).GetHashCode
        Return StringComparer.OrdinalIgnoreCase.GetHashCode(url.Location)
    End Function

    Public Overloads Function Compare(url1 As Url, url2 As Url) As Integer Implements Generic.IComparer(Of Url).Compare
        Return String.Compare(url1.Location, url2.Location, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
