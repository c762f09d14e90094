' Writes an indented XML settings file by hand, through a StreamWriter over a file stream opened
' with FileMode.Create. WriteStartElement stores the element name at the current depth in
' m_LevelNames and then raises m_Level. WriteEndElement lowers m_Level and closes the element with
' the stored name, so every start must be matched by an end, in nesting order. The typed
' WriteElement overloads turn their values into text and pass it to the String overload, which
' escapes the text and writes one line per element. Dispose flushes the writer and then the stream
' before it disposes the writer.
#Region "TextWriter support"
Friend NotInheritable Class XmlSettingsWriter
    Implements System.IDisposable

#Region "Constructors"
    Public Sub New(ByVal url As FilePath2)
        ' FileMode.Create replaces any existing file. m_Level starts at 1, so top-level elements
        ' get no indentation.
        Me.m_Stream = DriveMediaSource.CreateWriteStream(url, IO.FileMode.Create)
        Me.m_Writer = New IO.StreamWriter(Me.m_Stream)
        Me.m_Level = 1
    End Sub
#End Region

    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' The writer is flushed into the stream before the stream is flushed, so buffered text
        ' reaches the file; disposing the StreamWriter also closes the stream.
        Me.m_Writer.Flush()
        NativeClipHelpers.FlushFileStream(Me.m_Stream)
        Me.m_Writer.Dispose()
        GC.SuppressFinalize(Me)
    End Sub

#Region "Functions (public)"
    Public Sub WriteLine(ByVal data As String)
        ' Writes the text as it is, with no escaping and no indentation, so the caller must supply
        ' complete markup.
        Me.m_Writer.WriteLine(data)
    End Sub

    ' The opening tag
    Public Sub WriteStartElement(ByVal name As String)
        ' The name is stored at the current level before the increment, so the matching
        ' WriteEndElement finds it after its decrement. m_LevelNames has 33 slots, so at most 32
        ' elements can be open at once.
        Me.m_LevelNames(Me.m_Level) = name
        Me.IndentLine()
        Me.m_Writer.Write("<"c)
        Me.m_Writer.Write(name)
        Me.m_Writer.WriteLine(">"c)
        Me.m_Level += 1
    End Sub

    ''' <summary>
    ''' Attribute names and values are both escaped, and each value is wrapped in double quotes.
    ''' </summary>
    Public Sub WriteStartElement(ByVal name As String, ByVal attributes() As StringPair)
        Me.m_LevelNames(Me.m_Level) = name
        Me.IndentLine()
        Me.m_Writer.Write("<"c)
        Me.m_Writer.Write(name)
        For Each at As StringPair In attributes
            Me.m_Writer.Write(" "c)
            Me.WriteEscaped(at.First)
            Me.m_Writer.Write("=""")
            Me.WriteEscaped(at.Second)
            Me.m_Writer.Write(""""c)
        Next at
        Me.m_Writer.WriteLine(">"c)
        Me.m_Level += 1
    End Sub

    Public Overloads Sub WriteElement(ByVal name As String, ByVal value As Boolean)
        ' Booleans are written as lowercase "true" or "false".
        Me.WriteElement(name, If(value, "true", "false"))
    End Sub


    Public Overloads Sub WriteElement(ByVal name As String, ByVal value As Char)
        ' A Char is written as its UTF-16 code number; for example, "A" becomes "65".
        Me.WriteElement(name, AscW(value).ToString)
    End Sub


    Public Overloads Sub WriteElement(ByVal name As String, ByVal value As Byte)
        Me.WriteElement(name, value.ToString)
    End Sub


    Public Overloads Sub WriteElement(ByVal name As String, ByVal value As Byte())
        If value IsNot Nothing Then
            ' Bytes are written as Base64; a Nothing array writes nothing.
            Me.WriteElement(name, System.Convert.ToBase64String(value))
        End If
    End Sub


    Public Overloads Sub WriteElement(ByVal name As String, ByVal value As Integer)
        Me.WriteElement(name, value.ToString)
    End Sub


    Public Overloads Sub WriteElement(ByVal name As String, ByVal value As Long)
        Me.WriteElement(name, value.ToString)
    End Sub


    Public Overloads Sub WriteElement(ByVal name As String, ByVal value As Single)
        ' ToString without a format provider uses the current culture, so the decimal separator
        ' can differ between machines.
        Me.WriteElement(name, value.ToString)
    End Sub


    Public Overloads Sub WriteElement(ByVal name As String, ByVal value As Double)
        Me.WriteElement(name, value.ToString)
    End Sub


    Public Overloads Sub WriteElement(ByVal name As String, ByVal value As Color)
        ' Color.Empty is skipped; otherwise the signed ARGB integer is written, e.g. opaque red
        ' gives -65536.
        If Not value.IsEmpty Then
            Me.WriteElement(name, value.ToArgb)
        End If
    End Sub


    Public Overloads Sub WriteElement(ByVal name As String, ByVal value As Point)
        ' Points and sizes become a wrapper element with one child element per component.
        Me.WriteStartElement(name)
        Me.WriteElement("X", value.X)
        Me.WriteElement("Y", value.Y)
        Me.WriteEndElement()
    End Sub


    Public Overloads Sub WriteElement(ByVal name As String, ByVal value As Size)
        Me.WriteStartElement(name)
        Me.WriteElement("Width", value.Width)
        Me.WriteElement("Height", value.Height)
        Me.WriteEndElement()
    End Sub


    Public Overloads Sub WriteElement(ByVal name As String, ByVal value As Font)
        ' Stores the family name, the size in points and the style enum text (for example "Bold,
        ' Italic"); a Nothing font writes nothing.
        If value IsNot Nothing Then
            Me.WriteStartElement(name)
            Me.WriteElement("FontFamily", value.FontFamily.Name)
            Me.WriteElement("Size", value.SizeInPoints)
            Me.WriteElement("Style", value.Style.ToString)
            Me.WriteEndElement()
        End If
    End Sub


    Public Overloads Sub WriteElement(ByVal name As String, ByVal value As IList(Of String))
        ' value must not be Nothing, because For Each over Nothing throws; Nothing strings inside
        ' it are skipped by the String overload.
        Me.WriteStartElement(name)

        For Each element As String In value
            Me.WriteElement("string", element)
        Next
        Me.WriteEndElement()

    End Sub


    Public Overloads Sub WriteElement(ByVal name As String, ByVal value As IList(Of Int32))
        Me.WriteStartElement(name)

        For Each element As Int32 In value
            Me.WriteElement("int", element)
        Next
        Me.WriteEndElement()

    End Sub

    Public Overloads Sub WriteElement(name As String, value As IList(Of MusicBee.Media.TagCode), signed As Boolean)
        If value IsNot Nothing Then
            ' For empty lists here and in the other list overloads, the String overload is called
            ' with CStr(Nothing) instead of opening a wrapper element.
            If value.Count = 0 Then
                Me.WriteElement(name, CStr(Nothing))
            Else
                Me.WriteStartElement(name)
                For Each _tagCode As MusicBee.Media.TagCode In value
                    ' The signed flag picks only the child element name; in both cases the value
                    ' is written as a Byte.
                    If signed Then
                        Me.WriteElement("int", CByte(_tagCode))
                    Else
                        Me.WriteElement("unsignedByte", CByte(_tagCode))
                    End If
                Next
                Me.WriteEndElement()
            End If
        End If
    End Sub

    Public Overloads Sub WriteElement(name As String, value As SortOrder())
        If value IsNot Nothing Then
            If value.Length = 0 Then
                Me.WriteElement(name, CStr(Nothing))
            Else
                Me.WriteStartElement(name)
                For Each _sortOrder As SortOrder In value
                    ' Sort orders are written as integers, unlike ColumnSort, which writes the
                    ' enum name.
                    Me.WriteElement("int", CType(_sortOrder, Int32))
                Next
                Me.WriteEndElement()
            End If
        End If
    End Sub


    Public Overloads Sub WriteElement(ByVal name As String, ByVal value As List(Of ArtworkSourceKind))
        If value IsNot Nothing Then
            If value.Count = 0 Then
                Me.WriteElement(name, CStr(Nothing))
            Else
                Me.WriteStartElement(name)
                For Each item As ArtworkSourceKind In value
                    Me.WriteElement("int", CType(item, System.Int32))
                Next
                Me.WriteEndElement()
            End If
        End If
    End Sub


    Public Overloads Sub WriteElement(ByVal name As String, ByVal value As IList(Of FolderPath))
        If value IsNot Nothing Then
            If value.Count = 0 Then
                Me.WriteElement(name, CStr(Nothing))
            Else
                Me.WriteStartElement(name)
                For Each _folder As FolderPath In value
                    Me.WriteElement("string", CStr(_folder))
                Next
                Me.WriteEndElement()
            End If
        End If
    End Sub


    Public Overloads Sub WriteElement(ByVal name As String, ByVal value As IList(Of FilePath2))
        If value IsNot Nothing Then
            If value.Count = 0 Then
                Me.WriteElement(name, CStr(Nothing))
            Else
                Me.WriteStartElement(name)
                For Each _location As FilePath2 In value
                    Me.WriteElement("string", CStr(_location))
                Next
                Me.WriteEndElement()
            End If
        End If
    End Sub


    Public Overloads Sub WriteElement(ByVal name As String, ByVal value As IList(Of Char))
        If value IsNot Nothing Then
            If value.Count = 0 Then
                Me.WriteElement(name, CStr(Nothing))
            Else
                Me.WriteStartElement(name)
                For Each v As Char In value
                    Me.WriteElement("char", v)
                Next
                Me.WriteEndElement()
            End If
        End If
    End Sub


    Public Overloads Sub WriteElement(ByVal name As String, ByVal value As IList(Of TagValue))
        If value IsNot Nothing Then
            If value.Count = 0 Then
                ' A Nothing name writes the NamingRule elements with no wrapper, directly inside
                ' the element the caller has open.
                If name IsNot Nothing Then
                    Me.WriteElement(name, CStr(Nothing))
                End If
            Else
                If name IsNot Nothing Then
                    WriteStartElement(name)
                End If
                For Each kvp As TagValue In value
                    Me.WriteStartElement("NamingRule")
                    Me.WriteElement("Field", CType(kvp.Tag, System.Byte))
                    Me.WriteElement("Text", kvp.Value)
                    ' Func and Markup are written only when present, so readers must treat them as
                    ' optional.
                    If kvp.Details IsNot Nothing Then Me.WriteElement("Func", kvp.Details.ExpressionString(False))
                    If kvp.Extras IsNot Nothing Then Me.WriteElement("Markup", kvp.Extras.ToString)
                    Me.WriteEndElement()
                Next
                If name IsNot Nothing Then
                    Me.WriteEndElement()
                End If
            End If
        End If
    End Sub


    Public Overloads Sub WriteElement(ByVal name As String, ByVal value As PlaylistCriteria)
        If value IsNot Nothing Then
            ' Criteria with no rules write nothing. The Text description is written only when the
            ' query is wrapped by a name.
            If value.Rules.Length <> 0 Then
                If name IsNot Nothing Then
                    Me.WriteStartElement(name)
                End If
                Me.WriteStartElement("Query")
                If name IsNot Nothing Then
                    Me.WriteElement("Text", value.CustomDescription)
                End If
                Me.WriteCriteria(value)
                Me.WriteEndElement()
                If name IsNot Nothing Then
                    Me.WriteEndElement()
                End If
            End If
        End If
    End Sub

    Private Sub WriteCriteria(ByVal root As PlaylistCriteria)
        Me.WriteElement("CombineMethod", CInt(root.CombineMode))
        ' Recursive. InSet and NotInSet write every value as Value1..ValueN, numbered from 1;
        ' other comparisons write Value1 and an optional Value2. A nested group is named by its
        ' type plus the rule index, e.g. a nested Or on the third rule becomes "Or2".
        For i As Int32 = 0 To root.Rules.Length - 1
            Dim item As TagCondition
            item = root.Rules(i)
            Me.WriteStartElement("Criteria")
            Me.WriteElement("Field", CByte(item.Tag))
            Me.WriteElement("Comparison", CType(item.Comparison, Int32))

            Select Case item.Comparison
                Case MusicBee.Media.QueryComparisonType.InSet, MusicBee.Media.QueryComparisonType.NotInSet
                    For j As Int32 = 0 To item.Values.Length - 1
                        Me.WriteElement("Value" + CStr(j + 1), item.Values(j))
                    Next
                Case Else
                    Me.WriteElement("Value1", item.Value)
                    If Not String.IsNullOrEmpty(item.SecondValue) Then
                        Me.WriteElement("Value2", item.SecondValue)
                    End If
            End Select

            If item.NestedCondition IsNot Nothing AndAlso item.NestedCondition.Rules.Length > 0 Then
                Me.WriteStartElement(If(item.NestType = MusicBee.Media.QueryNestType.[Or], "Or", "And") + CStr(i))
                Me.WriteCriteria(item.NestedCondition)
                Me.WriteEndElement()
            End If
            Me.WriteEndElement()
        Next
    End Sub

    Public Overloads Sub WriteElement(ByVal name As String, ByVal value As IList(Of ColumnDefinition))
        If value IsNot Nothing Then
            If value.Count = 0 Then
                Me.WriteElement(name, CStr(Nothing))
            Else
                Me.WriteStartElement(name)
                For Each item As ColumnDefinition In value
                    Me.WriteStartElement("MediaField")
                    ' Each column stores its code as a byte and MinWidth under the name Width.
                    Me.WriteElement("Code", CByte(item.Code))
                    Me.WriteElement("Width", item.MinWidth)
                    Me.WriteEndElement()
                Next
                Me.WriteEndElement()
            End If
        End If
    End Sub


    Public Overloads Sub WriteElement(ByVal name As String, ByVal value As IList(Of ColumnSort))
        If value IsNot Nothing Then
            If value.Count = 0 Then
                Me.WriteElement(name, CStr(Nothing))
            Else
                Me.WriteStartElement(name)
                For Each item As ColumnSort In value
                    Me.WriteStartElement("ColumnSortOrder")
                    Me.WriteElement("ColumnIndex", item.Column)
                    ' The sort order is written as its enum name, not as a number.
                    Me.WriteElement("SortOrder", item.Order.ToString)
                    Me.WriteEndElement()
                Next
                Me.WriteEndElement()
            End If
        End If
    End Sub


    Public Overloads Sub WriteElement(ByVal name As String, ByVal value As String)
        ' Nothing writes nothing, "" writes a self-closing tag, and any other value is written
        ' escaped on one line; the element name itself is not escaped.
        If value IsNot Nothing Then
            Me.IndentLine()
            Me.m_Writer.Write("<"c)
            Me.m_Writer.Write(name)
            If value.Length = 0 Then
                Me.m_Writer.WriteLine(" />")
            Else
                Me.m_Writer.Write(">"c)
                Me.WriteEscaped(value)
                Me.m_Writer.Write("</")
                Me.m_Writer.Write(name)
                Me.m_Writer.WriteLine(">"c)
            End If
        End If
    End Sub

    Public Sub WriteOptionalValue(name As String, value As FolderPath)
        ' Empty paths are skipped; others are shortened through AppEnvironment.Paths.CompressPath
        ' before writing.
        If Not value.IsEmpty() Then
            WriteElement(name, AppEnvironment.Paths.CompressPath(CStr(value)))
        End If
    End Sub

    Public Sub WriteOptionalValues(name As String, value As List(Of FolderPath))
        Dim folders As List(Of FolderPath)
        ' A Nothing list writes nothing; each folder is compressed before it goes to the
        ' FolderPath list overload.
        If value IsNot Nothing Then
            folders = New List(Of FolderPath)
            For Each _folder As FolderPath In value
                folders.Add(CType(AppEnvironment.Paths.CompressPath(CStr(_folder)), FolderPath))
            Next
            WriteElement(name, CType(folders, IList(Of FolderPath)))
        End If
    End Sub

    Public Sub WriteOptionalPath(name As String, value As FilePath2)
        If Not value.IsEmpty() Then
            WriteElement(name, AppEnvironment.Paths.CompressPath(CStr(value)))
        End If
    End Sub

    Public Sub WritePathList(name As String, value As List(Of FilePath2))
        ' value must not be Nothing, because For Each over Nothing throws; each path is compressed
        ' before writing.
        Dim paths As New List(Of FilePath2)
        For Each _path As FilePath2 In value
            paths.Add(CType(AppEnvironment.Paths.CompressPath(CStr(_path)), FilePath2))
        Next
        WriteElement(name, CType(paths, IList(Of FilePath2)))
    End Sub


    Private Sub WriteEscaped(ByVal value As String)
        Me.m_Writer.Write(XmlScanner.EscapeXml(value))
    End Sub

#End Region

#Region "Functions (private)"
    ' Tab.
    Private Sub IndentLine()
        ' Indents one space for each level beyond the first; for example, level 3 gives two
        ' spaces.
        If Me.m_Level > 1 Then
            Me.m_Writer.Write(Space(Me.m_Level - 1))
        End If
    End Sub

    ' The closing tag.
    Public Sub WriteEndElement()
        ' Decrements first, so the slot read is the one the matching WriteStartElement filled at
        ' this depth.
        Me.m_Level -= 1
        Me.IndentLine()
        Me.m_Writer.Write("</")
        Me.m_Writer.Write(Me.m_LevelNames(Me.m_Level))
        Me.m_Writer.WriteLine(">"c)
    End Sub

#End Region

#Region "Fields (private)"
    ' The stream
    Private ReadOnly m_Stream As System.IO.FileStream

    ' The writer
    Private ReadOnly m_Writer As System.IO.StreamWriter

    ' The level
    Private m_Level As Int32 = 0

    ' The names
    Private ReadOnly m_LevelNames(32) As String
#End Region
End Class
#End Region
