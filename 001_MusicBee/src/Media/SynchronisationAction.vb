' Holds one synchronisation step: the source file and location, the target location and optional
' target file, the actions to apply, plus an optional target codec, play count increment and
' progress-counter flag.
Namespace Media

    Friend Class SynchronisationAction
        Public ReadOnly SourceFile As MediaFile
        Public SourceUrl As Url
        Public Actions As SynchronisationActions
        Public SourceFileTempDataUrl As Url = Url.Empty
        Public TargetFile As MediaFile
        Public TargetUrl As Url
        Public TargetCodec As FileCodec = FileCodec.Unknown
        Public IncrementalPlayCount As UShort
        Public DisableProgressCounters As Boolean

        ''' <summary>
        ''' The target file may be omitted and then stays Nothing; SourceFile is ReadOnly, so only
        ''' this constructor can set it.
        ''' </summary>
        Public Sub New(actions As SynchronisationActions, sourceUrl As Url, sourceFile As MediaFile, targetUrl As Url, Optional targetFile As MediaFile = Nothing)
            Me.Actions = actions
            Me.SourceUrl = sourceUrl
            Me.SourceFile = sourceFile
            Me.TargetUrl = targetUrl
            Me.TargetFile = targetFile
        End Sub
    End Class

End Namespace
