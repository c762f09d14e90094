' Holds the CD-ripping options as shared fields, filled from the application settings by Load and
' written back as XML by Save. The two methods use the same key names, so a key renamed in one
' must be renamed in the other. Drive options are read as repeated RipDrives.RipDriveOptions
' groups and written as RipDriveOptions elements nested in one RipDrives element. Three read-only
' properties derive values on each read: the output folder falls back to a folder under the
' library root when none is set, and the file and encoding profiles are looked up from the stored
' codec and category.
Imports System.IO
Imports MusicBee.Media
Imports System.ComponentModel

Namespace Settings
Class RipSettings
  ''' <summary>
  ''' Load replaces every field listed here. It never reassigns the two template objects or Drives;
  ''' it only changes their contents, so references held elsewhere see the loaded values.
  ''' </summary>
  Public Shared SaveIndividualTracks As Boolean = True
  Public Shared FilenameTemplate As New FileNamingConvention
  Public Shared AlbumFilenameTemplate As New FileNamingConvention
  ''' <summary>
  ''' May be empty. Code that needs the real output folder should read EffectiveTargetFolderPath
  ''' instead.
  ''' </summary>
  Public Shared BaseTargetFolderPath As FolderLocation
  Public Shared TargetCodec As FileCodec
  Public Shared TargetEncodingCategory As FileEncodingCategory
  Public Shared RipMode As RipMode
  Public Shared AutoRipOnInsert As Boolean
  Public Shared Drives As New List(Of CdStorageDriveSettings)
  Public Shared CalcVolumeLevelingValues As Boolean
  Public Shared SearchInternetForArtwork As Boolean
  Public Shared AddToInbox As Boolean
  Public Shared TrackPreGapHandling As PreGapHandling

  'Completion
  Public Shared EjectCdOnCompletion As Boolean
  Public Shared PlaySoundOnCompletion As Boolean
  Public Shared PlaySoundUrl As Url


  ''' <summary>
  ''' Enum settings are stored as integers and cast back with CType, which does not check that the
  ''' integer names a defined member.
  ''' </summary>
  Public Shared Sub Load(appSettings As ApplicationSettings)
    RipMode = CType(appSettings.GetInteger("RipMode"), RipMode)
    TargetCodec = CType(appSettings.GetInteger("RipCodec"), FileCodec)
    TargetEncodingCategory = CType(appSettings.GetInteger("RipEncodingCategory"), FileEncodingCategory)
    AutoRipOnInsert = appSettings.GetBoolean("RipAutoRipOnInsert")
    CalcVolumeLevelingValues = appSettings.GetBoolean("RipCalcVolumeLeveling")
    SearchInternetForArtwork = appSettings.GetBoolean("RipSearchInternetForArtwork")
    AddToInbox = appSettings.GetBoolean("RipAddToInbox")
    BaseTargetFolderPath = appSettings.GetString("RipFolderPath")
    SaveIndividualTracks = appSettings.GetBoolean("RipSaveIndividualTracks")
    TrackPreGapHandling = CType(appSettings.GetInteger("RipTrackPreGapHandling"), PreGapHandling)
    Dim rules = appSettings.GetNamingRules("RipFilenameTemplate.NamingRule")
    ' With no stored rules this falls back to four rules: album artist, album, track number and
    ' title, with "\" after each of the first two and a space after the track number.
    If rules.Length = 0 Then rules = New NamingRule() {New NamingRule(TagCode.AlbumArtist, "\"), New NamingRule(TagCode.Album, "\"), New NamingRule(TagCode.TrackNo, " "), New NamingRule(TagCode.Title)}

    FilenameTemplate.SetRules(rules, False)
    rules = appSettings.GetNamingRules("RipAlbumFilenameTemplate.NamingRule")
    ' The album template default is the same as the track template's first two rules, with no
    ' track number or title.
    If rules.Length = 0 Then rules = New NamingRule() {New NamingRule(TagCode.AlbumArtist, "\"), New NamingRule(TagCode.Album)}
    AlbumFilenameTemplate.SetRules(rules, False)
    EjectCdOnCompletion = appSettings.GetBoolean("RipEjectCdOnCompletion")
    PlaySoundOnCompletion = appSettings.GetBoolean("RipPlaySoundOnCompletion")
    PlaySoundUrl = New Url(appSettings.GetString("RipPlaySoundUrl"))

    ' Cleared first so that running Load again does not append duplicate drives.
    Drives.Clear()
    ' Each group holds the fields of one RipDriveOptions element, and the overloads that take
    ' driveFields read only within that group.
    For Each driveFields As List(Of XmlField) In appSettings.GetFilteredGroup("RipDrives.RipDriveOptions")
      Drives.Add(New CdStorageDriveSettings(appSettings.GetInteger("RipDrives.RipDriveOptions.DriveIndex", driveFields), _
                                             appSettings.GetInteger("RipDrives.RipDriveOptions.Offset", driveFields), _
                                             appSettings.GetInteger("RipDrives.RipDriveOptions.MaxRipSpeed", driveFields), _
                                             appSettings.GetBoolean("RipDrives.RipDriveOptions.ApplyJitterCorrection", driveFields), _
                                             appSettings.GetBoolean("RipDrives.RipDriveOptions.VerifyRip", driveFields), _
                                             appSettings.GetBoolean("RipDrives.RipDriveOptions.ValidateAgainstAccurateRip", driveFields), _
                                             appSettings.GetBoolean("RipDrives.RipDriveOptions.AlwaysShowAccurateRipResults", driveFields), _
                                             appSettings.GetBoolean("RipDrives.RipDriveOptions.VerifyC2Errors", driveFields)))
    Next
  End Sub

  ''' <summary>
  ''' Writes the keys that Load reads, as integers for enums and as strings for paths.
  ''' </summary>
  Public Shared Sub Save(writer As XmlStreamWriter)
    writer.WriteValue("RipMode", CInt(RipMode))
    writer.WriteValue("RipCodec", CInt(TargetCodec))
    writer.WriteValue("RipEncodingCategory", CInt(TargetEncodingCategory))
    writer.WriteValue("RipAutoRipOnInsert", AutoRipOnInsert)
    writer.WriteValue("RipCalcVolumeLeveling", CalcVolumeLevelingValues)
    writer.WriteValue("RipSearchInternetForArtwork", SearchInternetForArtwork)
    writer.WriteValue("RipAddToInbox", AddToInbox)
    ' Stores the base path rather than EffectiveTargetFolderPath, so an unset folder stays unset
    ' and keeps following the library root.
    writer.WriteValue("RipFolderPath", CStr(BaseTargetFolderPath))
    writer.WriteValue("RipSaveIndividualTracks", SaveIndividualTracks)
    writer.WriteValue("RipTrackPreGapHandling", CInt(TrackPreGapHandling))
    writer.WriteValue("RipFilenameTemplate", FilenameTemplate.Rules)
    writer.WriteValue("RipAlbumFilenameTemplate", AlbumFilenameTemplate.Rules)
    writer.WriteValue("RipEjectCdOnCompletion", EjectCdOnCompletion)
    writer.WriteValue("RipPlaySoundOnCompletion", PlaySoundOnCompletion)
    writer.WriteValue("RipPlaySoundUrl", CType(PlaySoundUrl, String))

    ' With no drives the RipDrives element is omitted. Load then finds no groups and leaves Drives
    ' empty, which gives the same result.
    If Drives.Count > 0 Then
      writer.WriteStartElement("RipDrives")
      For Each d In Drives
        writer.WriteStartElement("RipDriveOptions")
        writer.WriteValue("DriveIndex", d.DriveIndex)
        ' DriveReadOffset and MaximumRipSpeed are saved under the shorter keys Offset and
        ' MaxRipSpeed, which Load expects.
        writer.WriteValue("Offset", d.DriveReadOffset)
        writer.WriteValue("MaxRipSpeed", d.MaximumRipSpeed)
        writer.WriteValue("ApplyJitterCorrection", d.ApplyJitterCorrection)
        writer.WriteValue("VerifyRip", d.VerifyRip)
        writer.WriteValue("ValidateAgainstAccurateRip", d.ValidateAgainstAccurateRip)
        writer.WriteValue("AlwaysShowAccurateRipResults", d.AlwaysShowAccurateRipResults)
        writer.WriteValue("VerifyC2Errors", d.VerifyC2Errors)
        writer.WriteEndElement()
      Next
      writer.WriteEndElement()
    End If

  End Sub

  ''' <summary>
  ''' Recomputed on each read, so a later change to the library root moves the default rip folder
  ''' while no explicit folder is set.
  ''' </summary>
  Public Shared ReadOnly Property EffectiveTargetFolderPath As FolderLocation
    Get
      If Not BaseTargetFolderPath.IsEmpty Then Return BaseTargetFolderPath
      Return FolderLocation.BuildPath(Library.RootFolderPath, "Ripped Files")
    End Get
  End Property

  Public Shared ReadOnly Property TargetMediaFileSettings As FileSupportProfile
    Get
      Return Media.File.GetProfile(TargetCodec)
    End Get
  End Property

  Public Shared ReadOnly Property TargetEncodingProfile As EncodingProfile
    Get
      ' Uses the same codec profile as TargetMediaFileSettings, then selects the encoding profile
      ' for the stored category.
      Return Media.File.GetProfile(TargetCodec).GetEncodingProfile(TargetEncodingCategory)
    End Get
  End Property

End Class
End Namespace
