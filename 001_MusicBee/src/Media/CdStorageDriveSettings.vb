Namespace Media

  ''' <summary>
  ''' The saved rip options of one CD drive, matched to the drive by its index.
  ''' </summary>
  Friend NotInheritable Class CdStorageDriveSettings
    ''' <summary>
    ''' All fields are ReadOnly and are set only by the constructor, so changing a drive's options
    ''' means building a new instance and replacing the old one.
    ''' </summary>
    Public ReadOnly DriveIndex As Integer
    ''' <summary>
    ''' This and MaximumRipSpeed are stored exactly as passed; the class checks no range on either
    ''' value.
    ''' </summary>
    Public ReadOnly DriveReadOffset As Integer
    Public ReadOnly MaximumRipSpeed As Integer
    Public ReadOnly ApplyJitterCorrection As Boolean
    Public ReadOnly VerifyRip As Boolean
    Public ReadOnly ValidateAgainstAccurateRip As Boolean
    Public ReadOnly AlwaysShowAccurateRipResults As Boolean
    Public ReadOnly VerifyC2Errors As Boolean

    ''' <summary>
    ''' Each argument goes to the field of the same name. Six of them are Booleans in a row, so a
    ''' caller that swaps two of them compiles but silently exchanges those options.
    ''' </summary>
    Public Sub New(driveIndex As Integer, driveReadOffset As Integer, maximumRipSpeed As Integer, applyJitterCorrection As Boolean, verifyRip As Boolean, validateAgainstAccurateRip As Boolean, alwaysShowAccurateRipResults As Boolean, verifyC2Errors As Boolean)
      Me.DriveIndex = driveIndex
      Me.DriveReadOffset = driveReadOffset
      Me.MaximumRipSpeed = maximumRipSpeed
      Me.ApplyJitterCorrection = applyJitterCorrection
      Me.VerifyRip = verifyRip
      Me.ValidateAgainstAccurateRip = validateAgainstAccurateRip
      Me.AlwaysShowAccurateRipResults = alwaysShowAccurateRipResults
      Me.VerifyC2Errors = verifyC2Errors
    End Sub
  End Class

End Namespace
