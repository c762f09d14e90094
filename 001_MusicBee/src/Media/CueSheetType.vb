' Names the two cue sheet kinds the manager branches on.
Namespace Media

#Region "Enums"
Public Enum CueSheetType
    External
    Chapter
End Enum
#End Region
End Namespace
