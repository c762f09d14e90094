' Tracks one download request, its progress and its outcome, and sorts requests by when they were
' made. DownloadJobComparer puts jobs in oldest-first order by comparing RequestTime ticks. Each
' DownloadJob takes a sequential JobId from a shared counter and holds its source, temporary and
' target locations. It raises events when its byte count or status really changes. Setting
' DownloadStatus to Completed, Deleted or Failed clears the source file's status alert and the
' Paused flag, while SetStartDownload moves the job into Download and sets that alert.
Imports MusicBee.Portable

Namespace Media
    Class DownloadJobComparer
        Inherits Comparer(Of DownloadJob)
        ''' <summary>
        ''' The Long tick difference may not fit the Integer result, so only its sign is returned.
        ''' Example: ticks 100 and 250 give -150, so -1, and job1 sorts first as the earlier
        ''' request.
        ''' </summary>
        Public Overrides Function Compare(ByVal job1 As DownloadJob, ByVal job2 As DownloadJob) As Integer
            Dim tickDifference As Long
            tickDifference = job1.RequestTime.Ticks - job2.RequestTime.Ticks
            If tickDifference < 0 Then
                Return -1
            ElseIf tickDifference = 0 Then
                Return 0
            Else
                Return 1
            End If
        End Function
    End Class
    Friend Class DownloadJob
        Public Delegate Sub DownloadStatusChangedEventHandler(ByVal sender As Object, ByVal e As DownloadJob)
        Public Delegate Sub DownloadProgressChangedEventHandler(ByVal sender As Object, ByVal e As DownloadJob)
        Public Delegate Sub DownloadCompletedEventHandler(ByVal sender As Object, ByVal e As DownloadJob)
        Public Event DownloadStatusChanged As DownloadStatusChangedEventHandler
        Public Event DownloadProgressChanged As DownloadProgressChangedEventHandler
        Public Event DownloadCompleted As DownloadCompletedEventHandler
        Public Paused As Boolean = False

        ''' <summary>
        ''' Shared by all instances. Each constructor copies it into JobId and then increments it,
        ''' so ids run 0, 1, 2 in creation order.
        ''' </summary>
        Private Shared nextJobId As Integer = 0
        Public ReadOnly JobId As Integer
        Public ReadOnly RequestTime As Date
        Public SourceFile As MediaFile
        Public SourceUrl As Url
        Public TargetLibraryPath As FolderLocation
        Public TempUrl As Url
        Public TargetUrl As Url
        Public TargetFile As MediaFile
        Public Target As DownloadTargetContentType
        Public Category As DownloadCategory

        Public ReadOnly Username As String
        Public ReadOnly Password As String

        ''' <summary>
        ''' TotalBytesToReceive starts at 0, so ProgressPercentage reports 0 until a total is
        ''' assigned. Backing fields are written directly, so no events fire during construction.
        ''' </summary>
        Public Sub New(ByVal requestTime As Date, ByVal targetLibraryPath As FolderLocation, ByVal file As MediaFile, ByVal sourceUrl As Url, ByVal tempUrl As Url, ByVal targetUrl As Url, ByVal target As DownloadTargetContentType, ByVal category As DownloadCategory, ByVal downloadStatus As DownloadState, ByVal username As String, ByVal password As String)
            Me.JobId = nextJobId
            nextJobId += 1
            Me.RequestTime = requestTime
            Me.TempUrl = tempUrl
            Me.SourceUrl = sourceUrl
            Me.SourceFile = file
            Me.TargetLibraryPath = targetLibraryPath
            Me.TargetFile = Nothing
            Me.TargetUrl = targetUrl
            Me.Target = target
            Me.Category = category
            Me.Username = username
            Me.Password = password
            Me.downloadStatusValue = downloadStatus
            Me.TotalBytesToReceive = 0
            Me.bytesReceivedValue = 0
        End Sub
        ''' <summary>
        ''' Same as the other constructor, except that the expected byte count is supplied up front.
        ''' </summary>
        Public Sub New(ByVal requestTime As Date, ByVal targetLibraryPath As FolderLocation, ByVal file As MediaFile, ByVal sourceUrl As Url, ByVal tempUrl As Url, ByVal targetUrl As Url, ByVal target As DownloadTargetContentType, ByVal category As DownloadCategory, ByVal downloadStatus As DownloadState, ByVal totalBytesToReceive As Integer, ByVal username As String, ByVal password As String)
            Me.JobId = nextJobId
            nextJobId += 1
            Me.RequestTime = requestTime
            Me.TempUrl = tempUrl
            Me.SourceUrl = sourceUrl
            Me.SourceFile = file
            Me.TargetLibraryPath = targetLibraryPath
            Me.TargetFile = Nothing
            Me.TargetUrl = targetUrl
            Me.Target = target
            Me.Category = category
            Me.Username = username
            Me.Password = password
            Me.downloadStatusValue = downloadStatus
            Me.TotalBytesToReceive = totalBytesToReceive
            Me.bytesReceivedValue = 0
        End Sub

        Private bytesReceivedValue As Long
        Public Property BytesReceived() As Long
            Get
                Return Me.bytesReceivedValue
            End Get
            Set(ByVal value As Long)
                ' Returning early on an unchanged value means DownloadProgressChanged fires only
                ' for real changes.
                If value = Me.bytesReceivedValue Then Return
                Me.bytesReceivedValue = value
                RaiseEvent DownloadProgressChanged(Me, Me)
            End Set
        End Property

        Private downloadStatusValue As DownloadState
        Public Property DownloadStatus() As DownloadState
            Get
                ' Paused masks the stored state without altering it. OriginalDownloadStatus
                ' returns the stored state underneath.
                If Me.Paused Then Return DownloadState.Paused
                Return Me.downloadStatusValue
            End Get
            Set(ByVal value As DownloadState)
                ' The comparison uses the stored value, not the paused view. Setting the same
                ' state again while paused therefore changes nothing, and Paused stays set.
                If value = Me.downloadStatusValue Then Return
                Me.downloadStatusValue = value
                Select Case Me.downloadStatusValue
                    ' DownloadStatusChanged is raised before DownloadCompleted, so status handlers
                    ' run before completion handlers.
                    Case DownloadState.Completed
                        Me.SourceFile(TagCode.StatusAlert) = ""
                        Me.Paused = False
                        RaiseEvent DownloadStatusChanged(Me, Me)
                        RaiseEvent DownloadCompleted(Me, Me)
                    ' Clearing Paused in these final states lets the getter report the real
                    ' outcome instead of Paused.
                    Case DownloadState.Deleted, DownloadState.Failed
                        Me.SourceFile(TagCode.StatusAlert) = ""
                        Me.Paused = False
                        RaiseEvent DownloadStatusChanged(Me, Me)
                    ' All other states leave the status alert and the Paused flag untouched.
                    Case Else
                        RaiseEvent DownloadStatusChanged(Me, Me)
                End Select
            End Set
        End Property
        Public ReadOnly Property OriginalDownloadStatus() As DownloadState
            Get
                Return Me.downloadStatusValue
            End Get
        End Property
        ''' <summary>
        ''' This reads the stored state, so a queued or downloading job still counts as activated
        ''' while paused.
        ''' </summary>
        Public ReadOnly Property IsDownloadActivated() As Boolean
            Get
                Return Me.downloadStatusValue = DownloadState.Queued OrElse Me.downloadStatusValue = DownloadState.Download
            End Get
        End Property
        Public ReadOnly Property StatusDescription() As String
            Get
                Select Case Me.downloadStatusValue
                    Case DownloadState.Completed
                        Return "Completed"
                    Case DownloadState.Failed
                        Return "Failed"
                    Case DownloadState.Deleted
                        Return "Stopped"
                    Case Else
                        ' Paused affects only non-final states here. A completed, failed or
                        ' deleted job shows its outcome even if Paused is set.
                        If Me.Paused Then Return "Paused"
                        If Me.downloadStatusValue = DownloadState.Download Then Return "Downloading..."
                        ' Remaining states use the description text attached to the enum value.
                        Return EnumHelper.GetDescription(Me.downloadStatusValue)
                End Select
            End Get
        End Property

        Public ReadOnly Property TargetDescription() As String
            Get
                Select Case Me.Target
                    Case DownloadTargetContentType.Inbox
                        Return "Inbox"
                    Case DownloadTargetContentType.Library
                        Return "Library"
                    Case DownloadTargetContentType.Podcasts
                        Return "Podcasts"
                    Case Else
                        ' Any target other than these three shows the folder of TargetUrl, so that
                        ' URL must be set for such targets.
                        Return Me.TargetUrl.FolderPath
                End Select
            End Get
        End Property

        Public TotalBytesToReceive As Long

        Public ReadOnly Property ProgressPercentage() As Integer
            Get
                ' A zero total means the size is unknown, and the check also avoids dividing by
                ' zero.
                If Me.TotalBytesToReceive = 0 Then Return 0
                If Me.BytesReceived > Me.TotalBytesToReceive Then Return 100
                ' Integer division truncates: 512 of 2048 bytes gives 51200 \ 2048 = 25, and 1 of
                ' 3 gives 33. Counts beyond the total were already clamped to 100 above.
                Return CInt(Me.BytesReceived * 100 \ Me.TotalBytesToReceive)
            End Get
        End Property
        Public Exception As Exception
        Public ClientId As Integer
        Public ReadOnly Property Completed() As Boolean
            Get
                ' This goes through the DownloadStatus getter, so a job with Paused set reads as
                ' neither completed nor deleted.
                Return DownloadStatus = DownloadState.Completed
            End Get
        End Property
        Public ReadOnly Property Deleted() As Boolean
            Get
                Return DownloadStatus = DownloadState.Deleted
            End Get
        End Property
        ''' <summary>
        ''' Status is set first, so DownloadStatusChanged handlers still see the previous alert
        ''' text. The downloading message is written afterwards.
        ''' </summary>
        Public Sub SetStartDownload()
            Me.DownloadStatus = DownloadState.Download
            Me.SourceFile(TagCode.StatusAlert) = Localisation.DownloadingMessage
        End Sub
    End Class
End Namespace
