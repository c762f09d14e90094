Imports System.Xml
Imports Xunit

' The web services read their JSON answers through JsonParser.
Public Class JsonParserTests
    <Fact>
    Public Sub ReadsPropertyNamesAndStringValues()
        Dim names As New List(Of String)
        Dim values As New List(Of String)
        ' The artistName value holds escaped quotes (\"), so the reader must turn each into a
        ' plain quote, giving A "B".
        Using reader As New MusicBee.JsonParser("{""results"":[{""wrapperType"":""artist"",""artistName"":""A \""B\""""}]}")
            While reader.Read()
                ' Each JSON key comes back as an Element named by that key; "results" is skipped
                ' because its value is the array, which has no string of its own.
                If reader.NodeType = XmlNodeType.Element AndAlso reader.Name <> "results" Then
                    names.Add(reader.Name)
                    values.Add(reader.ReadString())
                End If
            End While
        End Using
        Assert.Equal({"wrapperType", "artistName"}, names.ToArray())
        Assert.Equal({"artist", "A ""B"""}, values.ToArray())
    End Sub

    <Fact>
    Public Sub DecodesEscapedBackslashesAndLineFeeds()
        Dim values As New List(Of String)
        ' The JSON text here reads "C:\\new\\" and "a\nb", which must decode to C:\new\ and to a,
        ' a line feed, then b.
        Using reader As New MusicBee.JsonParser("{""path"":""C:\\new\\"",""text"":""a\nb""}")
            While reader.Read()
                If reader.NodeType = XmlNodeType.Element Then values.Add(reader.Name & "=" & reader.ReadString())
            End While
        End Using
        Assert.Equal({"path=C:\new\", "text=a" & vbLf & "b"}, values.ToArray())
    End Sub
End Class
