' Reads OPML outline documents into a tree of OpmlOutline nodes and writes podcast subscriptions
' back out as OPML. ParseOpml walks the XML once and keeps a stack of open folder nodes, so nested
' outline elements land under the right parent. It collects rss or link entries as title and feed
' URL pairs in Feeds. An include entry becomes a child holding only a Title and Url, and calling
' LoadFromText on that child fetches the Url, parses the response and fills in the child. SaveOpml
' writes a flat body of rss outlines, which ParseOpml reads back into the root's Feeds.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml

Friend NotInheritable Class OpmlOutline
 Public Title As String = ""
 ''' <summary>
 ''' ParseOpml sets this only on children made from include outlines; LoadFromText fetches from it.
 ''' </summary>
 Public Url As Url = Nothing
 Public Children As New List(Of OpmlOutline)
 Public Feeds As New List(Of KeyValuePair(Of String, Url))

#Region " Methods "

 Public Function LoadFromText() As Boolean
  Dim requester As New Net.HttpSession
  Dim text As String = requester.RequestXml(Url)
  Dim parsed As OpmlOutline = Nothing
  ' Walks backwards so that removing a character never shifts indices still to be visited. It
  ' strips control characters below space, but keeps whitespace such as tab, CR and LF.
  For i As Integer = text.Length - 1 To 0 Step -1
   If text(i) < " "c AndAlso Not Char.IsWhiteSpace(text(i)) Then
    text = text.Remove(i, 1)
   End If
  Next i
  ' On a parse failure this node is left as it was and the caller gets False.
  If Not ParseOpml(text, False, parsed) Then
   Return False
  End If
  ' Takes the parsed lists themselves rather than merging, so earlier Children and Feeds are
  ' dropped.
  Me.Title = parsed.Title
  Me.Children = parsed.Children
  Me.Feeds = parsed.Feeds
  Return True
 End Function

 ''' <summary>
 ''' Returns True only when an opml element was seen, and result is assigned only then, so on False
 ''' it keeps what the caller passed. With feedsOnly set, include and folder outlines are skipped
 ''' and current never leaves the root, so every feed lands in the root's Feeds.
 ''' </summary>
 Public Shared Function ParseOpml(ByVal xml As String, ByVal feedsOnly As Boolean, ByRef result As OpmlOutline) As Boolean
  Try
   Dim root As New OpmlOutline
   Dim isOpml As Boolean = False
   Dim stack As New List(Of OpmlOutline) From {root}
   Dim current As OpmlOutline = root
   ' Has one entry per non-empty outline start tag, recording whether it pushed a folder, so the
   ' matching end tag knows whether to pop. Self-closing outlines produce no end node and get no
   ' entry.
   Dim pushedFlags As New List(Of Boolean)
   Using tr As New XmlTextReader(xml, XmlNodeType.Document, Nothing)
    ' Turns off resolution of external resources, such as DTDs referenced by the document.
    tr.XmlResolver = Nothing
    tr.WhitespaceHandling = WhitespaceHandling.None
    While tr.Read
     If tr.NodeType = XmlNodeType.Element Then
      Select Case tr.Name.ToLower
       Case "opml"
        isOpml = True
       Case "head"
        Using xmlSubtree As XmlReader = tr.ReadSubtree
         While xmlSubtree.Read
          If xmlSubtree.NodeType = XmlNodeType.Element Then
           Select Case xmlSubtree.Name.ToLower
            Case "title"
             ' Decodes entities still present after XML parsing, so a title written as &amp;amp;
             ' ends up as &.
             root.Title = WebUtility.HtmlDecode(xmlSubtree.ReadString)
           End Select
          End If
         End While
         xmlSubtree.Close()
        End Using
       Case "body"
        Using xmlSubtree As XmlReader = tr.ReadSubtree
         While xmlSubtree.Read
          If xmlSubtree.NodeType = XmlNodeType.Element AndAlso String.Compare(xmlSubtree.Name, "outline", StringComparison.OrdinalIgnoreCase) = 0 Then
           Dim didPush As Boolean = False
           Dim outlineText As String = xmlSubtree.GetAttribute("text")
           If outlineText IsNot Nothing Then
            outlineText = outlineText.Trim()
           End If
           Dim outlineType As String = xmlSubtree.GetAttribute("type")
           ' Type values are compared case-sensitively, so an outline with type RSS matches no
           ' branch and is ignored.
           If outlineType = "include" Then
            If Not feedsOnly AndAlso Not String.IsNullOrEmpty(outlineText) Then
             Dim child As New OpmlOutline() With {.Title = WebUtility.HtmlDecode(outlineText), .Url = New Url(xmlSubtree.GetAttribute("url"))}
             current.Children.Add(child)
            End If
           ElseIf outlineType = "rss" OrElse outlineType = "link" Then
            Dim feedUrl As New Url(xmlSubtree.GetAttribute("xmlUrl"))
            If feedUrl.IsEmpty Then
             feedUrl = New Url(xmlSubtree.GetAttribute("url"))
            End If
            If Not feedUrl.IsEmpty Then
             ' Removes the 13-character ?format=pcast suffix, so a location ending in
             ' feed?format=pcast becomes one ending in feed.
             If feedUrl.Location.EndsWith("?format=pcast", StringComparison.OrdinalIgnoreCase) Then
              feedUrl = New Url(feedUrl.Location.Substring(0, feedUrl.Location.Length - 13))
             End If
             ' A feed with no text attribute is dropped even when its URL is usable.
             If Not String.IsNullOrEmpty(outlineText) Then
              Dim entry As New KeyValuePair(Of String, Url)(WebUtility.HtmlDecode(outlineText), feedUrl)
              current.Feeds.Add(entry)
             End If
            End If
           ElseIf outlineType = Nothing AndAlso Not feedsOnly AndAlso Not String.IsNullOrEmpty(outlineText) Then
            Dim child As New OpmlOutline() With {.Title = WebUtility.HtmlDecode(outlineText)}
            current.Children.Add(child)
            ' Only a folder with content becomes the new parent; a self-closing folder stays an
            ' empty child.
            If Not xmlSubtree.IsEmptyElement Then
             current = child
             stack.Add(current)
             didPush = True
            End If
           End If
           If Not xmlSubtree.IsEmptyElement Then
            pushedFlags.Add(didPush)
           End If
          ElseIf xmlSubtree.NodeType = XmlNodeType.EndElement AndAlso String.Compare(xmlSubtree.Name, "outline", StringComparison.OrdinalIgnoreCase) = 0 Then
           Dim wasPushed As Boolean = pushedFlags(pushedFlags.Count - 1)
           pushedFlags.RemoveAt(pushedFlags.Count - 1)
           If wasPushed Then
            ' Never pops the root; reaching it stops reading the body.
            If stack.Count = 1 Then
             Exit While
            End If
            stack.RemoveAt(stack.Count - 1)
            current = stack.Item(stack.Count - 1)
           End If
          End If
         End While
        End Using
      End Select
     End If
    End While
   End Using
   If isOpml Then
    result = root
   End If
   Return isOpml
  Catch ex As Exception
   ErrorHandler.LogMessage(ex.Message)
   Return False
  End Try
 End Function

 Public Shared Sub SaveOpml(ByVal feeds As List(Of Media.Subscription), ByVal path As Url)
  ' FileMode.Create overwrites an existing file. The inner Using closes the writer first, which
  ' flushes the closing tags.
  Using fs As FileStream = Win32.NativeIO.File.OpenWriteStream(path, FileMode.Create, FileAccess.Write, FileShare.None, 4096, False)
   Using xw As New XmlTextWriter(fs, Encoding.UTF8)
    xw.Formatting = Formatting.Indented
    xw.Indentation = 2
    xw.WriteProcessingInstruction("xml", "version=""1.0"" encoding=""UTF-8""")
    xw.WriteStartElement("opml")
    xw.WriteAttributeString("version", "2.0")
    xw.WriteStartElement("head")
    xw.WriteStartElement("title")
    xw.WriteString("MusicBee Podcast Subscriptions")
    xw.WriteEndElement()
    xw.WriteEndElement()
    xw.WriteStartElement("body")
    For Each feed As Media.Subscription In feeds
     xw.WriteStartElement("outline")
     xw.WriteAttributeString("text", feed.Name)
     xw.WriteAttributeString("title", feed.Name)
     xw.WriteAttributeString("type", "rss")
     xw.WriteAttributeString("xmlUrl", feed.Url.ToString)
     ' htmlUrl is written only for subscriptions that have a home page.
     If Not feed.HomePage.IsEmpty Then
      xw.WriteAttributeString("htmlUrl", feed.HomePage.ToString)
     End If
     xw.WriteEndElement()
    Next feed
    xw.WriteEndElement()
    xw.WriteEndElement()
   End Using
  End Using
 End Sub

#End Region

End Class
