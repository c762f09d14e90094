Imports System.IO

Namespace Media

  Partial Friend NotInheritable Class File

    Partial Friend NotInheritable Class Tagging

      ''' <summary>
      ''' The custom tag slots (Custom1 to Custom20): which tag each slot is assigned (its id), and
      ''' the field that tag has in each tag format. The known tags come from Configuration.xml,
      ''' the user's own from CustomTagConfig.xml in the application data folder.
      ''' </summary>
      Friend NotInheritable Class CustomTags

        Private Sub New()
        End Sub

        Public Shared ReadOnly AllTagCodes As TagCode() = {
          TagCode.Custom1, TagCode.Custom2, TagCode.Custom3, TagCode.Custom4, TagCode.Custom5,
          TagCode.Custom6, TagCode.Custom7, TagCode.Custom8, TagCode.Custom9, TagCode.Custom10,
          TagCode.Custom11, TagCode.Custom12, TagCode.Custom13, TagCode.Custom14, TagCode.Custom15,
          TagCode.Custom16, TagCode.Custom17, TagCode.Custom18, TagCode.Custom19, TagCode.Custom20}

        ''' <summary>
        ''' Slots past the custom codes (20 to 25) stay unassigned.
        ''' </summary>
        Public Shared ReadOnly AssignedTagId(25) As String
        Public Shared ReadOnly AssignedTagMapping(25) As CustomTagMapping
        Public Shared ReadOnly TagMappingLookup As New Dictionary(Of String, CustomTagMapping)(StringComparer.OrdinalIgnoreCase)

        Public Shared CompilationFlagIndex As Integer = -1
        Public Shared CompilationFlagField As TagCode = TagCode.None
        Public Shared InvolvedPeopleIndex As Integer = -1
        Public Shared InvolvedPeopleField As TagCode = TagCode.None
        Public Shared ReleaseDateTimeIndex As Integer = -1
        Public Shared MusicianCreditsDeprecatedField As TagCode = TagCode.None

        ''' <summary>
        ''' Custom slots that older settings used for tags that now have their own code: the slot's
        ''' code and the code its data moves to.
        ''' </summary>
        Private Shared ReadOnly upgradedTags As New Dictionary(Of TagCode, TagCode)

        Private Shared ReadOnly userTagsUrl As Func(Of String) = Function() Path.Combine(CStr(EnvironmentSettings.ApplicationDataPath), "CustomTagConfig.xml")

        Public Shared ReadOnly Property TagMapping As IEnumerable(Of CustomTagMapping)
          Get
            Return TagMappingLookup.Values
          End Get
        End Property

        Public Shared Function GetTagCode(ByVal index As Integer) As TagCode
          If index < 0 OrElse index >= AllTagCodes.Length Then Return TagCode.None
          Return AllTagCodes(index)
        End Function

        Public Shared Function GetTagIndex(ByVal code As TagCode) As Integer
          Return Array.IndexOf(AllTagCodes, code)
        End Function

        Public Shared Function IsCustomTag(ByVal code As TagCode) As Boolean
          Return GetTagIndex(code) <> -1
        End Function

        ''' <summary>
        ''' The field a custom tag has in a tag format; a tag without a field of its own there is
        ''' kept in a user field named by its id.
        ''' </summary>
        Friend Shared Function GetFieldName(ByVal mapping As CustomTagMapping, ByVal format As FileTagFormats) As String
          Select Case format
            Case FileTagFormats.Id3, FileTagFormats.Wave, FileTagFormats.Aiff
              Dim code As String = If(String.IsNullOrEmpty(mapping.Id3v24Code), mapping.Id3v23Code, mapping.Id3v24Code)
              Return If(String.IsNullOrEmpty(code), "TXXX/" & mapping.Id, code)
            Case FileTagFormats.VorbisComment
              Return If(String.IsNullOrEmpty(mapping.VorbisCommentsCode), mapping.Id.ToUpperInvariant(), mapping.VorbisCommentsCode)
            Case FileTagFormats.Mpeg4
              Return If(String.IsNullOrEmpty(mapping.MpegCode), "----:com.apple.iTunes:" & mapping.Id, mapping.MpegCode)
            Case FileTagFormats.Wma
              Return If(String.IsNullOrEmpty(mapping.WmaCode), mapping.Id, mapping.WmaCode)
            Case Else
              Return mapping.Ape2Code
          End Select
        End Function

        ''' <summary>
        ''' The custom tag whose field in the tag format is the name given.
        ''' </summary>
        Public Shared Function GetTagMapping(ByVal name As String, ByVal format As FileTagFormats) As CustomTagMapping
          For Each mapping As CustomTagMapping In TagMappingLookup.Values
            If String.Compare(GetFieldName(mapping, format), name, StringComparison.OrdinalIgnoreCase) = 0 Then Return mapping
            If format = FileTagFormats.Id3 AndAlso String.Compare(mapping.Id3v23Code, name, StringComparison.OrdinalIgnoreCase) = 0 Then Return mapping
          Next
          Return Nothing
        End Function

        ''' <summary>
        ''' Reads the Tag children of the CustomTags element of Configuration.xml, up to its
        ''' closing tag, then the user's own tags:
        ''' &lt;Tag Id="..." Id3v23="..." Id3v24="..." Wma="..." VorbisComments="..." Mpeg="..."
        ''' Ape2="..." /&gt;.
        ''' </summary>
        Public Shared Sub LoadTags(ByVal reader As XmlStreamReader)
          ReadTags(reader, "CustomTags", True)
          Dim userFile As String = userTagsUrl()
          If IO.File.Exists(userFile) Then
            Using stream As New FileStream(userFile, FileMode.Open, FileAccess.Read, FileShare.Read)
              Dim userReader As New XmlStreamReader(stream)
              ReadTags(userReader, "CustomTags", False)
            End Using
          End If
          ConfigureAssignedTags()
        End Sub

        Private Shared Sub ReadTags(ByVal reader As XmlStreamReader, ByVal containerId As String, ByVal isStandard As Boolean)
          Do While Not reader.EndOfStream
            Dim element As XmlElement = reader.GetNextElement()
            If element.ElementType = XmlElementType.ClosingElement AndAlso element.Id = containerId Then Exit Do
            If element.ElementType <> XmlElementType.Element OrElse element.Id <> "Tag" OrElse String.IsNullOrEmpty(element("Id")) Then Continue Do
            Dim mapping As New CustomTagMapping(element("Id"), element("Id3v23"), element("Id3v24"), element("Wma"), element("VorbisComments"), element("Mpeg"), element("Ape2")) With {.IsStandardTag = isStandard}
            TagMappingLookup(mapping.Id) = mapping
          Loop
        End Sub

        ''' <summary>
        ''' Writes the user's own tags (those not from Configuration.xml).
        ''' </summary>
        Public Shared Sub SaveTags()
          Dim settings As New Xml.XmlWriterSettings With {.Indent = True}
          Using writer As Xml.XmlWriter = Xml.XmlWriter.Create(userTagsUrl(), settings)
            writer.WriteStartElement("CustomTags")
            For Each mapping As CustomTagMapping In TagMappingLookup.Values
              If mapping.IsStandardTag Then Continue For
              writer.WriteStartElement("Tag")
              writer.WriteAttributeString("Id", mapping.Id)
              writer.WriteAttributeString("Id3v23", If(mapping.Id3v23Code, ""))
              writer.WriteAttributeString("Id3v24", If(mapping.Id3v24Code, ""))
              writer.WriteAttributeString("Wma", If(mapping.WmaCode, ""))
              writer.WriteAttributeString("VorbisComments", If(mapping.VorbisCommentsCode, ""))
              writer.WriteAttributeString("Mpeg", If(mapping.MpegCode, ""))
              writer.WriteAttributeString("Ape2", If(mapping.Ape2Code, ""))
              writer.WriteEndElement()
            Next
            writer.WriteEndElement()
          End Using
        End Sub

        ''' <summary>
        ''' Resolves each slot's assigned id to its mapping (an id that is no known tag gets user
        ''' fields named by it) and finds the slots holding the compilation flag, the involved
        ''' people list and the release date.
        ''' </summary>
        Public Shared Sub ConfigureAssignedTags()
          CompilationFlagIndex = -1
          CompilationFlagField = TagCode.None
          InvolvedPeopleIndex = -1
          InvolvedPeopleField = TagCode.None
          ReleaseDateTimeIndex = -1
          For index As Integer = 0 To AssignedTagId.Length - 1
            Dim id As String = AssignedTagId(index)
            If String.IsNullOrEmpty(id) OrElse index >= AllTagCodes.Length Then
              AssignedTagMapping(index) = Nothing
              Continue For
            End If
            Dim mapping As CustomTagMapping = Nothing
            If Not TagMappingLookup.TryGetValue(id, mapping) Then mapping = New CustomTagMapping(id, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing) With {.IsStandardTag = False}
            AssignedTagMapping(index) = mapping
            Select Case If(mapping.Id3v24Code, mapping.Id3v23Code)
              Case "TCMP"
                CompilationFlagIndex = index
                CompilationFlagField = GetTagCode(index)
              Case "TIPL", "IPLS"
                InvolvedPeopleIndex = index
                InvolvedPeopleField = GetTagCode(index)
              Case "TDRL"
                ReleaseDateTimeIndex = index
            End Select
          Next
          CustomTagsVerison += 1
        End Sub

#Region " Upgrade of custom slots to tags of their own "

        ''' <summary>
        ''' Takes note of the custom slots that older settings assigned to tags which now have a
        ''' code of their own (the pair's code is the slot, its value the slot's id).
        ''' </summary>
        Public Shared Sub InitialiseCustomTagUpgrade(ByVal slots As List(Of TagCodeValuePair))
          upgradedTags.Clear()
          For Each slot As TagCodeValuePair In slots
            Dim target As TagCode = TagCode.None
            Select Case slot.Value
              Case "Title Sort-Order" : target = TagCode.SortTitle
              Case "Album Sort-Order" : target = TagCode.SortAlbum
              Case "Album Artist Sort-Order" : target = TagCode.SortAlbumArtist
              Case "Artist Sort-Order" : target = TagCode.SortArtist
              Case "Composer Sort-Order" : target = TagCode.SortComposer
              Case "Language" : target = TagCode.Language
              Case "Original Artist" : target = TagCode.OriginalArtist
              Case "Original Album" : target = TagCode.OriginalAlbum
              Case "Original Year" : target = TagCode.OriginalYear
            End Select
            If target <> TagCode.None Then upgradedTags(slot.Code) = target
          Next
        End Sub

        ''' <summary>
        ''' A tag code stored by an older version: an upgraded custom slot reads as the code its
        ''' data moved to.
        ''' </summary>
        Public Shared Function GetRemappedTag(ByVal storedCode As Byte) As TagCode
          Dim code As TagCode = CType(storedCode, TagCode)
          Dim target As TagCode
          If upgradedTags.TryGetValue(code, target) Then Return target
          Return code
        End Function

        ''' <summary>
        ''' Moves the data of the upgraded custom slots of every file in the library to the tags
        ''' of their own.
        ''' </summary>
        Public Shared Sub MoveUpgradedCustomTagData()
          If upgradedTags.Count = 0 Then Return
          For Each file As MediaFile In FileManager.GetCachedFiles()
            For Each upgrade As KeyValuePair(Of TagCode, TagCode) In upgradedTags
              Dim value As String = file(upgrade.Key)
              If value.Length = 0 Then Continue For
              file(upgrade.Value) = value
              file(upgrade.Key) = ""
            Next
          Next
        End Sub

        ''' <summary>
        ''' Frees the upgraded custom slots once their data has moved.
        ''' </summary>
        Public Shared Sub RemoveUpgradedCustomTags()
          If upgradedTags.Count = 0 Then Return
          For Each slot As TagCode In upgradedTags.Keys
            Dim index As Integer = GetTagIndex(slot)
            If index <> -1 Then AssignedTagId(index) = Nothing
          Next
          upgradedTags.Clear()
          ConfigureAssignedTags()
        End Sub

#End Region

      End Class

      ''' <summary>
      ''' The virtual tag slots (Virtual1 to Virtual50): each has an id and a template that
      ''' computes its value from the file's other tags.
      ''' </summary>
      Friend NotInheritable Class VirtualTags

        Private Sub New()
        End Sub

        Public Shared ReadOnly AllTagCodes As TagCode() = BuildCodes()
        Public Shared ReadOnly TagMappingId(AllTagCodes.Length - 1) As String
        Public Shared ReadOnly TagMappingTemplate(AllTagCodes.Length - 1) As NamingConvention

        Shared Sub New()
          For i As Integer = 0 To TagMappingTemplate.Length - 1
            TagMappingTemplate(i) = New NamingConvention()
          Next
        End Sub

        Private Shared Function BuildCodes() As TagCode()
          Dim codes As New List(Of TagCode)
          For i As Integer = 1 To 50
            Dim code As TagCode
            If [Enum].TryParse("Virtual" & i, code) Then codes.Add(code)
          Next
          Return codes.ToArray()
        End Function

        Public Shared Function GetTagCode(ByVal index As Integer) As TagCode
          If index < 0 OrElse index >= AllTagCodes.Length Then Return TagCode.None
          Return AllTagCodes(index)
        End Function

        Public Shared Function GetTagIndex(ByVal code As TagCode) As Integer
          Return Array.IndexOf(AllTagCodes, code)
        End Function

        Public Shared Function IsVirtualTag(ByVal code As TagCode) As Boolean
          Return GetTagIndex(code) <> -1
        End Function

        ''' <summary>
        ''' Whether the value of a virtual tag is computed from the tag given.
        ''' </summary>
        Public Shared Function IsDependency(ByVal code As TagCode, ByVal dependsOn As TagCode) As Boolean
          Dim index As Integer = GetTagIndex(code)
          Return index <> -1 AndAlso TagMappingTemplate(index) IsNot Nothing AndAlso TagMappingTemplate(index).IsDependency(dependsOn)
        End Function

      End Class

    End Class

  End Class

End Namespace
