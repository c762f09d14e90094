Namespace Media

  ''' <summary>
  ''' What the library keeps about one picture of a file: its category, its comments, where it is
  ''' held (embedded in the file, linked to a picture file, or both) and the linked file's url.
  ''' A value type: callers change a copy and write it back with ArtworkCollection.Update.
  ''' </summary>
  Friend Structure PictureInformation
    Public Category As PictureCategory
    Public Comments As String
    Public Locations As PictureLocations
    Public LinkedFileUrl As Url

    Public Sub New(ByVal category As PictureCategory)
      Me.Category = category
      Me.Comments = ""
      Me.Locations = PictureLocations.EmbedInFile
      Me.LinkedFileUrl = Url.Empty
    End Sub

    Public Sub New(ByVal category As PictureCategory, ByVal comments As String, ByVal locations As PictureLocations, ByVal linkedFileUrl As Url, ByVal data As Object)
      Me.Category = category
      Me.Comments = If(comments, "")
      Me.Locations = locations
      Me.LinkedFileUrl = linkedFileUrl
    End Sub

    Public ReadOnly Property EmbedInFile As Boolean
      Get
        Return (Locations And PictureLocations.EmbedInFile) <> 0
      End Get
    End Property

    Public ReadOnly Property LinkToFile As Boolean
      Get
        Return (Locations And (PictureLocations.LinkToOrganisedCopy Or PictureLocations.LinkToSource)) <> 0 AndAlso Not LinkedFileUrl.IsEmpty
      End Get
    End Property

    ''' <summary>
    ''' A number standing for the linked file (0 for none), to find the files linked to one
    ''' picture file quickly; the case of the path does not count.
    ''' </summary>
    Public ReadOnly Property LinkedFileUrlId As Integer
      Get
        Return GetLinkedFileUrlId(LinkedFileUrl)
      End Get
    End Property

    Public Shared Function GetLinkedFileUrlId(ByVal url As Url) As Integer
      If url.IsEmpty Then Return 0
      Dim id As Integer = StringComparer.OrdinalIgnoreCase.GetHashCode(url.Location)
      Return If(id = 0, 1, id)
    End Function

    ''' <summary>
    ''' The linked picture file, with a relative link resolved against the folder of the file.
    ''' Empty when the picture is not linked.
    ''' </summary>
    Public Function GetLinkedFileUrl(ByVal file As MediaFile) As Url
      If Not LinkToFile Then Return Url.Empty
      If LinkedFileUrl.IsUrlRooted OrElse file Is Nothing Then Return LinkedFileUrl
      Return New Url(IO.Path.Combine(IO.Path.GetDirectoryName(file.Url.Location), LinkedFileUrl.Location))
    End Function
  End Structure

  ''' <summary>
  ''' A picture with its data: the information kept in the library and the image bytes.
  ''' </summary>
  Friend Class Picture
    Public Properties As PictureInformation
    Public Data As BufferedData

    Public Sub New()
      Properties = New PictureInformation(PictureCategory.Unknown)
    End Sub

    Public Sub New(ByVal category As PictureCategory)
      Properties = New PictureInformation(category)
    End Sub

    Public Sub New(ByVal category As PictureCategory, ByVal data As BufferedData)
      Properties = New PictureInformation(category)
      Me.Data = data
    End Sub

    Public Sub New(ByVal category As PictureCategory, ByVal data As Byte())
      Me.New(category, New BufferedData(data))
    End Sub

    Public Sub New(ByVal properties As PictureInformation, ByVal data As BufferedData)
      Me.Properties = properties
      Me.Data = data
    End Sub

    Public Property Locations As PictureLocations
      Get
        Return Properties.Locations
      End Get
      Set(value As PictureLocations)
        Properties.Locations = value
      End Set
    End Property

    Public Property LinkedFileUrl As Url
      Get
        Return Properties.LinkedFileUrl
      End Get
      Set(value As Url)
        Properties.LinkedFileUrl = value
      End Set
    End Property

    Public ReadOnly Property LinkToFile As Boolean
      Get
        Return Properties.LinkToFile
      End Get
    End Property

    ''' <summary>
    ''' The image type, read from the first bytes of the data.
    ''' </summary>
    Public ReadOnly Property MimeType As String
      Get
        Return GetMimeType(Data)
      End Get
    End Property

    Public ReadOnly Property Encoding As ImageEncoding
      Get
        If Data.IsNothing Then Return ImageEncoding.Invalid
        Select Case MimeType
          Case "image/png" : Return ImageEncoding.Png
          Case "image/gif" : Return ImageEncoding.Gif
          Case "image/bmp" : Return ImageEncoding.Bmp
        End Select
        Return If(Data.Length >= 2 AndAlso Data.Value(0) = &HFF AndAlso Data.Value(1) = &HD8, ImageEncoding.Jpeg, ImageEncoding.Unknown)
      End Get
    End Property

    ''' <summary>
    ''' The image as a bitmap of its own (it does not hold on to the data).
    ''' </summary>
    Public Function ToBitmap() As Bitmap
      Using stream As New IO.MemoryStream(Data.Value, 0, Data.Length, False)
        Using image As Image = Image.FromStream(stream)
          Return New Bitmap(image)
        End Using
      End Using
    End Function

    Public Function GetDefaultFileExtension() As String
      Select Case MimeType
        Case "image/png" : Return ".png"
        Case "image/gif" : Return ".gif"
        Case "image/bmp" : Return ".bmp"
        Case Else : Return ".jpg"
      End Select
    End Function

    ''' <summary>
    ''' The width and height of the image; an empty size when the data is no image.
    ''' </summary>
    Public Function GetSize(Optional ByVal useCache As Boolean = True) As Size
      If Data.IsNothing Then Return Size.Empty
      Try
        Using stream As New IO.MemoryStream(Data.Value, 0, Data.Length, False)
          Using image As Image = Image.FromStream(stream, False, False)
            Return image.Size
          End Using
        End Using
      Catch ex As ArgumentException
        Return Size.Empty
      End Try
    End Function

    Public Function Clone() As Picture
      Return New Picture(Properties, Data)
    End Function

    ''' <summary>
    ''' Writes the image data to a file.
    ''' </summary>
    Public Sub Save(ByVal url As Url)
      Using stream As New IO.FileStream(url.Location, IO.FileMode.Create, IO.FileAccess.Write)
        stream.Write(Data.Value, 0, Data.Length)
      End Using
    End Sub

    Public Overloads Shared Function Equals(ByVal data1 As BufferedData, ByVal data2 As BufferedData) As Boolean
      If data1.Length <> data2.Length Then Return False
      For i As Integer = 0 To data1.Length - 1
        If data1.Value(i) <> data2.Value(i) Then Return False
      Next
      Return True
    End Function

    ''' <summary>
    ''' The display name of a category: its Description attribute, else the member's name.
    ''' </summary>
    Public Shared Function GetPictureCategoryName(ByVal category As PictureCategory) As String
      Dim field As Reflection.FieldInfo = GetType(PictureCategory).GetField(category.ToString())
      If field Is Nothing Then Return category.ToString()
      Dim attributes As Object() = field.GetCustomAttributes(GetType(ComponentModel.DescriptionAttribute), False)
      If attributes.Length = 0 OrElse CType(attributes(0), ComponentModel.DescriptionAttribute).Description.Length = 0 Then
        Return If(category = PictureCategory.Unknown, "", category.ToString())
      End If
      Return CType(attributes(0), ComponentModel.DescriptionAttribute).Description
    End Function

    Public Shared Function GetMimeType(ByVal data As BufferedData) As String
      If data.Length >= 4 Then
        Dim v As Byte() = data.Value
        If v(0) = &H89 AndAlso v(1) = &H50 AndAlso v(2) = &H4E AndAlso v(3) = &H47 Then Return "image/png"
        If v(0) = &H47 AndAlso v(1) = &H49 AndAlso v(2) = &H46 Then Return "image/gif"
        If v(0) = &H42 AndAlso v(1) = &H4D Then Return "image/bmp"
      End If
      Return "image/jpeg"
    End Function
  End Class

  ''' <summary>
  ''' The pictures of a file as the library keeps them. A collection made with a url is managed
  ''' by the file's device (IsInitialised is False): its pictures are read from there.
  ''' </summary>
  Friend Structure ArtworkCollection
    Implements IEnumerable(Of PictureInformation)

    Private items As PictureInformation()
    Private externalUrl As Url

    Public Sub New(ByVal url As Url)
      externalUrl = url
    End Sub

    Public ReadOnly Property IsInitialised As Boolean
      Get
        Return externalUrl.IsEmpty
      End Get
    End Property

    Public ReadOnly Property Count As Integer
      Get
        Return If(items Is Nothing, 0, items.Length)
      End Get
    End Property

    Public Function HasContent() As Boolean
      Return Count > 0 OrElse Not IsInitialised
    End Function

    Default Public ReadOnly Property Item(ByVal index As Integer) As PictureInformation
      Get
        Return items(index)
      End Get
    End Property

    Public Function Clone() As ArtworkCollection
      Dim copy As New ArtworkCollection With {.externalUrl = externalUrl}
      If items IsNot Nothing Then copy.items = CType(items.Clone(), PictureInformation())
      Return copy
    End Function

    Public Sub Clear()
      items = Nothing
      externalUrl = Url.Empty
    End Sub

    Public Sub Add(ByVal info As PictureInformation)
      Insert(Count, info)
    End Sub

    Public Sub Insert(ByVal index As Integer, ByVal info As PictureInformation)
      Dim list As New List(Of PictureInformation)(If(items, New PictureInformation() {}))
      list.Insert(index, info)
      items = list.ToArray()
      externalUrl = Url.Empty
    End Sub

    Public Sub Update(ByVal index As Integer, ByVal info As PictureInformation)
      items(index) = info
    End Sub

    Public Sub RemoveAt(ByVal index As Integer)
      Dim list As New List(Of PictureInformation)(items)
      list.RemoveAt(index)
      items = If(list.Count = 0, Nothing, list.ToArray())
    End Sub

    ''' <summary>
    ''' Puts the picture first, replacing the present first picture.
    ''' </summary>
    Public Sub SetPrimaryPicture(ByVal info As PictureInformation)
      If Count = 0 Then
        Add(info)
      Else
        items(0) = info
      End If
    End Sub

    ''' <summary>
    ''' Moves the picture at index to the front.
    ''' </summary>
    Public Sub Promote(ByVal index As Integer)
      Dim info As PictureInformation = items(index)
      RemoveAt(index)
      Insert(0, info)
    End Sub

    ''' <summary>
    ''' Moves the picture at index to the position toIndex.
    ''' </summary>
    Public Sub Promote(ByVal index As Integer, ByVal toIndex As Integer)
      Dim info As PictureInformation = items(index)
      RemoveAt(index)
      Insert(Math.Min(toIndex, Count), info)
    End Sub

    Public Function GetEnumerator() As IEnumerator(Of PictureInformation) Implements IEnumerable(Of PictureInformation).GetEnumerator
      Return CType(If(items, New PictureInformation() {}), IEnumerable(Of PictureInformation)).GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
      Return GetEnumerator()
    End Function

    ''' <summary>
    ''' The pictures of the file with their data: the embedded ones read from the file in order,
    ''' the linked ones read from their picture file.
    ''' </summary>
    Public Shared Function GetPictures(ByVal file As MediaFile) As List(Of Picture)
      Dim embedded As List(Of Picture) = StorageManager.GetFileArtwork(file.Url)
      If Not file.Artwork.IsInitialised Then Return embedded
      Dim pictures As New List(Of Picture)(file.Artwork.Count)
      Dim embeddedIndex As Integer = 0
      For Each info As PictureInformation In file.Artwork
        Dim data As BufferedData = Nothing
        If info.EmbedInFile AndAlso embeddedIndex < embedded.Count Then
          data = embedded(embeddedIndex).Data
          embeddedIndex += 1
        ElseIf info.LinkToFile Then
          Dim linkedUrl As Url = info.GetLinkedFileUrl(file)
          If IO.File.Exists(linkedUrl.Location) Then data = New BufferedData(IO.File.ReadAllBytes(linkedUrl.Location))
        End If
        pictures.Add(New Picture(info, data))
      Next
      Return pictures
    End Function

    Public Shared Function TryGetPrimaryPictureData(ByVal file As MediaFile, ByRef data As BufferedData) As Boolean
      If file.Artwork.IsInitialised AndAlso file.Artwork.Count = 0 Then Return False
      Dim pictures As List(Of Picture) = GetPictures(file)
      If pictures.Count = 0 OrElse pictures(0).Data.IsNothing Then Return False
      data = pictures(0).Data
      Return True
    End Function

    Public Shared Function TryGetPrimaryPictureImage(ByVal file As MediaFile, ByRef image As Win32.SynchronisedBitmap) As Boolean
      Dim data As BufferedData = Nothing
      If Not TryGetPrimaryPictureData(file, data) Then Return False
      image = Win32.SynchronisedBitmap.CreateFromImage(data, True)
      Return image IsNot Nothing
    End Function
  End Structure

End Namespace
