''' <summary>
''' Writes indented XML text, one element per line, to a file or to a stream supplied by the caller.
''' WriteStartElement records each element name by nesting level so WriteEndElement can close it
''' without being told the name; start and end calls must therefore balance and close innermost
''' first. The WriteValue overloads turn typed values into text and funnel into WriteValue(name,
''' String), which writes one leaf element with text escaped by XmlParser.EscapeValue. Collections
''' and structured values become a container with one child per item. Dispose flushes the text and,
''' for a file, flushes it to disc.
''' </summary>
Friend Class XmlStreamWriter
    Implements IDisposable

    ''' <summary>
    ''' Set only by the file constructor; Dispose uses it to flush to disc.
    ''' </summary>
    Private stream As IO.FileStream
    Private writer As IO.StreamWriter
    Private indent As Integer = 0
    ''' <summary>
    ''' indent is the current nesting level plus one, and names(indent) holds the name of the
    ''' element opened at that level. Indices 1 to 32 are usable, so opening a 33rd nested element
    ''' throws IndexOutOfRangeException.
    ''' </summary>
    Private names(32) As String

    Public Sub New(url As Url)
        ' Creates or replaces the file. The StreamWriter's default encoding writes UTF-8 without a
        ' byte-order mark, which XmlStreamReader treats as UTF-8.
        stream = Media.MassStorage.OpenFileWriteStream(url, IO.FileMode.Create)
        writer = New IO.StreamWriter(stream)
        ' Starting at 1 makes WriteIndent emit no spaces at the top level.
        indent = 1
    End Sub

    ''' <summary>
    ''' Writes into the caller's stream (a part of another settings file), with nothing flushed to disc.
    ''' </summary>
    Public Sub New(stream As IO.Stream)
        writer = New IO.StreamWriter(stream)
        indent = 1
    End Sub

    ''' <summary>
    ''' The writer is flushed before FlushToDisc so its buffered text reaches the file first.
    ''' Disposing the StreamWriter also closes the stream under it, including one supplied by the
    ''' caller. writer is cleared so that a second call does nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not writer Is Nothing Then
            writer.Flush()
            If stream IsNot Nothing Then stream.FlushToDisc()
            writer.Dispose()
            writer = Nothing
        End If
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Writes text verbatim, with no escaping and no indentation.
    ''' </summary>
    Public Sub WriteLine(text As String)
        writer.WriteLine(text)
    End Sub

    Private Sub WriteIndent()
        ' One space per level below the top, so indent 3 writes two spaces.
        If indent > 1 Then writer.Write(Space(indent - 1))
    End Sub

    Public Sub WriteStartElement(name As String)
        names(indent) = name
        WriteIndent()
        writer.Write("<"c)
        writer.Write(name)
        writer.WriteLine(">"c)
        indent += 1
    End Sub


    ''' <summary>
    ''' Attribute names and values are escaped like element text and enclosed in double quotes.
    ''' </summary>
    Public Sub WriteStartElement(name As String, ParamArray attributes As XmlField())
        names(indent) = name
        WriteIndent()
        writer.Write("<"c)
        writer.Write(name)
        For Each attribute As XmlField In attributes
            writer.Write(" "c)
            WriteValue(attribute.Id)
            writer.Write("=""")
            WriteValue(attribute.Value)
            writer.Write(""""c)
        Next
        writer.WriteLine(">"c)
        indent += 1
    End Sub

    Public Sub WriteValue(name As String, value As Boolean)
        If value Then
            WriteValue(name, "true")
        Else
            WriteValue(name, "false")
        End If
    End Sub

    ''' <summary>
    ''' A Char is stored as its numeric code, so 'A' is written as 65.
    ''' </summary>
    Public Sub WriteValue(name As String, value As Char)
        WriteValue(name, AscW(value).ToString)
    End Sub

    Public Sub WriteValue(name As String, value As Byte)
        WriteValue(name, value.ToString)
    End Sub

    ''' <summary>
    ''' Byte arrays are written as Base64; Nothing writes nothing.
    ''' </summary>
    Public Sub WriteValue(name As String, value As Byte())
        If value IsNot Nothing Then
            WriteValue(name, Convert.ToBase64String(value))
        End If
    End Sub

    Public Sub WriteValue(name As String, value As Int32)
        WriteValue(name, value.ToString)
    End Sub

    Public Sub WriteValue(name As String, value As Int64)
        WriteValue(name, value.ToString)
    End Sub

    ''' <summary>
    ''' Numbers use ToString with the current culture, so for Single and Double the decimal
    ''' separator follows the thread's culture.
    ''' </summary>
    Public Sub WriteValue(name As String, value As Single)
        WriteValue(name, value.ToString)
    End Sub

    Public Sub WriteValue(name As String, value As Double)
        WriteValue(name, value.ToString)
    End Sub

    ''' <summary>
    ''' Point and Size become a container with two integer children.
    ''' </summary>
    Public Sub WriteValue(name As String, value As Point)
        WriteStartElement(name)
        WriteValue("X", value.X)
        WriteValue("Y", value.Y)
        WriteEndElement()
    End Sub

    Public Sub WriteValue(name As String, value As Size)
        WriteStartElement(name)
        WriteValue("Width", value.Width)
        WriteValue("Height", value.Height)
        WriteEndElement()
    End Sub

    ''' <summary>
    ''' A font is stored as its family name, its size in points and the style enum's name, such as
    ''' "Bold, Italic"; Nothing writes nothing.
    ''' </summary>
    Public Sub WriteValue(name As String, value As Font)
        If Not value Is Nothing Then
            WriteStartElement(name)
            WriteValue("FontFamily", value.FontFamily.Name)
            WriteValue("Size", value.SizeInPoints)
            WriteValue("Style", value.Style.ToString)
            WriteEndElement()
        End If
    End Sub

    ''' <summary>
    ''' Writes one string child per item. Nothing items are skipped by the String overload, and an
    ''' empty list still writes an open and close pair.
    ''' </summary>
    Public Sub WriteValue(name As String, values As IList(Of String))
        WriteStartElement(name)
        For Each value As String In values
            WriteValue("string", value)
        Next
        WriteEndElement()
    End Sub

    Public Sub WriteValue(name As String, values As IList(Of Int32))
        WriteStartElement(name)
        For Each value As Int32 In values
            WriteValue("int", value)
        Next
        WriteEndElement()
    End Sub

    ''' <summary>
    ''' widenToInteger changes only the child element's name, int or unsignedByte; the text is the
    ''' byte value in both cases.
    ''' </summary>
    Public Sub WriteValue(name As String, values As IList(Of Media.TagCode), widenToInteger As Boolean)
        If values IsNot Nothing Then
            If values.Count = 0 Then
                WriteValue(name, CStr(Nothing))
            Else
                WriteStartElement(name)
                For Each value As Media.TagCode In values
                    If widenToInteger Then
                        WriteValue("int", CByte(value))
                    Else
                        WriteValue("unsignedByte", CByte(value))
                    End If
                Next
                WriteEndElement()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Enum values are written as their integer values in int children.
    ''' </summary>
    Public Sub WriteValue(name As String, values As Windows.Forms.SortOrder())
        If values IsNot Nothing Then
            If values.Length = 0 Then
                WriteValue(name, CStr(Nothing))
            Else
                WriteStartElement(name)
                For Each value As Windows.Forms.SortOrder In values
                    WriteValue("int", CInt(value))
                Next
                WriteEndElement()
            End If
        End If
    End Sub

    Public Sub WriteValue(name As String, values As List(Of Media.WebHost))
        If values IsNot Nothing Then
            If values.Count = 0 Then
                WriteValue(name, CStr(Nothing))
            Else
                WriteStartElement(name)
                For Each value As Media.WebHost In values
                    WriteValue("int", CInt(value))
                Next
                WriteEndElement()
            End If
        End If
    End Sub

    Public Sub WriteValue(name As String, values As IList(Of FolderLocation))
        If values IsNot Nothing Then
            If values.Count = 0 Then
                WriteValue(name, CStr(Nothing))
            Else
                WriteStartElement(name)
                For Each value As String In values
                    WriteValue("string", value)
                Next
                WriteEndElement()
            End If
        End If
    End Sub

    Public Sub WriteValue(name As String, values As IList(Of Url))
        If values IsNot Nothing Then
            If values.Count = 0 Then
                WriteValue(name, CStr(Nothing))
            Else
                WriteStartElement(name)
                For Each value As String In values
                    WriteValue("string", value)
                Next
                WriteEndElement()
            End If
        End If
    End Sub

    Public Sub WriteValue(name As String, values As IList(Of Char))
        If values IsNot Nothing Then
            If values.Count = 0 Then
                WriteValue(name, CStr(Nothing))
            Else
                WriteStartElement(name)
                For Each value As Char In values
                    WriteValue("char", value)
                Next
                WriteEndElement()
            End If
        End If
    End Sub

    ''' <summary>
    ''' With name Nothing, the NamingRule elements go straight into whatever element the caller has
    ''' open, with no wrapper. Func is written only when the rule has conditional rules.
    ''' </summary>
    Public Sub WriteValue(name As String, values As IList(Of Media.NamingRule))
        If values IsNot Nothing Then
            If values.Count = 0 Then
                If name IsNot Nothing Then WriteValue(name, CStr(Nothing))
            Else
                If name IsNot Nothing Then WriteStartElement(name)
                For Each rule As Media.NamingRule In values
                    WriteStartElement("NamingRule")
                    WriteValue("Field", CByte(rule.Field))
                    WriteValue("Text", rule.Text)
                    If rule.ConditionalRules IsNot Nothing Then
                        WriteValue("Func", rule.ConditionalRules.ToString(False))
                    End If
                    WriteEndElement()
                Next
                If name IsNot Nothing Then WriteEndElement()
            End If
        End If
    End Sub

    Public Sub WriteValue(name As String, value As Media.Query)
        ' A query with no conditions writes nothing, not even the wrappers; name Nothing omits
        ' only the outer wrapper.
        If value IsNot Nothing AndAlso value.Conditions.Length <> 0 Then
            If name IsNot Nothing Then WriteStartElement(name)
            WriteStartElement("Query")
            WriteConditions(value)
            WriteEndElement()
            If name IsNot Nothing Then WriteEndElement()
        End If
    End Sub

    ''' <summary>
    ''' Writes CombineMethod and one Criteria per condition, recursing for nested queries. Each
    ''' nested level adds two element levels, the And element and its Criteria, which count against
    ''' the 32-level limit of names.
    ''' </summary>
    Private Sub WriteConditions(value As Media.Query)
        WriteValue("CombineMethod", CInt(value.CombineMethod))
        For c As Integer = 0 To value.Conditions.Length - 1
            Dim condition As Media.QueryCondition = value.Conditions(c)
            WriteStartElement("Criteria")
            WriteValue("Field", CByte(condition.Field))
            WriteValue("Comparison", CInt(condition.ComparisonType))
            Select Case condition.ComparisonType
                ' List comparisons number their values from 1, so a three-item list gives Value1,
                ' Value2 and Value3.
                Case Media.QueryComparisonType.IsAnyOf, Media.QueryComparisonType.IsNoneOf
                    For i As Integer = 0 To condition.CompareToList.Count - 1
                        WriteValue("Value" & CStr(i + 1), condition.CompareToList(i))
                    Next
                Case Else
                    WriteValue("Value1", condition.CompareTo1)
                    ' Value2 is left out when it is null or empty.
                    If Not String.IsNullOrEmpty(condition.CompareTo2) Then
                        WriteValue("Value2", condition.CompareTo2)
                    End If
            End Select
            ' A nested query is wrapped in "And" plus the zero-based index of its parent
            ' condition, so a nest under the third condition is written as And2.
            If condition.Nest IsNot Nothing AndAlso condition.Nest.Conditions.Length > 0 Then
                WriteStartElement("And" & CStr(c))
                WriteConditions(condition.Nest)
                WriteEndElement()
            End If
            WriteEndElement()
        Next
    End Sub

    Public Sub WriteValue(name As String, values As IList(Of Media.Field))
        If values IsNot Nothing Then
            If values.Count = 0 Then
                WriteValue(name, CStr(Nothing))
            Else
                WriteStartElement(name)
                ' Each field becomes a MediaField holding its code as a byte and its width.
                For Each value As Media.Field In values
                    WriteStartElement("MediaField")
                    WriteValue("Code", CByte(value.Code))
                    WriteValue("Width", value.Width)
                    WriteEndElement()
                Next
                WriteEndElement()
            End If
        End If
    End Sub

    Public Sub WriteValue(name As String, values As IList(Of ColumnSortOrder))
        If values IsNot Nothing Then
            If values.Count = 0 Then
                WriteValue(name, CStr(Nothing))
            Else
                WriteStartElement(name)
                For Each value As ColumnSortOrder In values
                    WriteStartElement("ColumnSortOrder")
                    WriteValue("ColumnIndex", value.ColumnIndex)
                    ' SortOrder is written as its enum name, not its number.
                    WriteValue("SortOrder", value.SortOrder.ToString)
                    WriteEndElement()
                Next
                WriteEndElement()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The leaf writer. Nothing writes nothing; an empty string writes a self-closing element,
    ''' which XmlParser reads back as an empty value. Anything else is written on one line with
    ''' escaped text, while the name itself is not escaped: ("Title", "a&amp;b") at indent 2 gives "
    ''' &lt;Title&gt;a&amp;amp;b&lt;/Title&gt;".
    ''' </summary>
    Public Sub WriteValue(name As String, value As String)
        If value Is Nothing Then Return
        WriteIndent()
        writer.Write("<"c)
        writer.Write(name)
        If value.Length = 0 Then
            writer.WriteLine(" />")
            Return
        End If
        writer.Write(">"c)
        WriteValue(value)
        writer.Write("</")
        writer.Write(name)
        writer.WriteLine(">"c)
    End Sub

    Public Sub WriteFolderLocation(name As String, path As FolderLocation)
        ' A non-empty location goes through PortableUrlResolver.GetRelativePath before it is
        ' written; an empty one writes nothing.
        If Not path.IsEmpty Then
            WriteValue(name, Settings.EnvironmentSettings.PortableUrlResolver.GetRelativePath(path))
        End If
    End Sub

    Public Sub WriteFolderLocationList(name As String, paths As List(Of FolderLocation))
        Dim outputPaths As New List(Of FolderLocation)
        ' Each path is converted the same way, and the list is then written as string children.
        For Each path As FolderLocation In paths
            outputPaths.Add(Settings.EnvironmentSettings.PortableUrlResolver.GetRelativePath(path))
        Next
        WriteValue(name, outputPaths)
    End Sub

    Public Sub WriteUrl(name As String, url As Url)
        If Not url.IsEmpty Then
            WriteValue(name, Settings.EnvironmentSettings.PortableUrlResolver.GetRelativePath(url))
        End If
    End Sub

    Public Sub WriteUrlList(name As String, paths As List(Of FolderLocation))
        Dim outputPaths As New List(Of Url)
        ' Each entry is read as a Url, converted with GetRelativePath and written through the Url
        ' list overload as string children.
        For Each path As Url In paths
            outputPaths.Add(Settings.EnvironmentSettings.PortableUrlResolver.GetRelativePath(path))
        Next
        WriteValue(name, outputPaths)
    End Sub

    ''' <summary>
    ''' Writes escaped text with no element around it.
    ''' </summary>
    Private Sub WriteValue(value As String)
        writer.Write(XmlParser.EscapeValue(value))
    End Sub

    Public Sub WriteEndElement()
        ' Decrementing first brings indent back to the level WriteStartElement used, so the same
        ' names slot is read and the same indentation is written.
        indent -= 1
        WriteIndent()
        writer.Write("</")
        writer.Write(names(indent))
        writer.WriteLine(">"c)
    End Sub

End Class
