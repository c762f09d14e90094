' Keeps a persistent queue of file downloads and runs them on a shared thread queue, resuming
' partial files across restarts. Jobs live in a shared dictionary keyed by job id. Save writes
' them to Downloads.dat and Initialise reads them back, so Initialise has to run before anything
' else is queued. QueueFile creates or reuses a job and hands ExecuteDownloadFile to the thread
' queue. That method streams the response into a temporary file, then calls SaveCompletedJob to
' move the result into the library, the podcast store, the inbox or a plain target. Pause, resume
' and removal keep the shared JobsActive flag and the status events in step with the jobs.
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports MusicBee.Net

Namespace Media

Friend Class DownloadManager

#Region "Events"
   ''' <summary>
   ''' Raised from QueueFile once a brand-new job is in the dictionary, before it is saved or
   ''' enqueued.
   ''' </summary>
   Public Shared Event NewFileDownloading(ByVal job As DownloadJob)
   ''' <summary>
   ''' Raised whenever JobsActive flips, so listeners should read JobsActive rather than expect a
   ''' value.
   ''' </summary>
   Public Shared Event DownloadManagerStatusChanged()
   ''' <summary>
   ''' Raised for per-job changes: start, failure, completion and removal.
   ''' </summary>
   Public Shared Event DownloadStatusChanged(ByVal job As DownloadJob)
#End Region

#Region "Fields"
   'public variables
   Public Shared JobsActive As Boolean = False

   'private variables
   Private Shared ReadOnly jobsInQueue As New Dictionary(Of Integer, DownloadJob)

   ''' <summary>
   ''' Built from ServicePointManager's default connection limit and BelowNormal thread priority.
   ''' Work is enqueued with the job id as key, so RemoveQueuedJob can abort a single job.
   ''' </summary>
   Private Shared ReadOnly threadQueue As New ThreadQueue(ServicePointManager.DefaultConnectionLimit, ThreadPriority.BelowNormal)
#End Region


#Region "ShutDown & startup"
   Public Shared Sub Initialise()
      Try
         ' Installed before any job can run, so every HTTPS request made through
         ' ServicePointManager uses the callback at the end of this class.
         ServicePointManager.ServerCertificateValidationCallback = AddressOf ServerCertificateValidationCallback
         Dim fileUrl As Url = FileLocation.BuildUrl(Settings.EnvironmentSettings.ApplicationDataPath, "Downloads.dat")
         ' With no saved file there is nothing to restore, and the resume pass below is skipped
         ' too.
         If Not Win32.NativeIO.File.Exists(fileUrl) Then Return
         Using fileStream As IO.FileStream = Win32.NativeIO.File.OpenReadStream(fileUrl, IO.FileShare.Read, IO.FileOptions.SequentialScan, False)
            Using reader As New IO.StreamReader(fileStream)
               ' Each record is the block that Save writes: time, optional "$user" and "$password"
               ' lines, "#library path", source, temp and target urls, two enum integers, total
               ' bytes, and the status name.
               While Not reader.EndOfStream
                  Dim requestTime As Date
                  ' An unreadable time does not reject the record; the load time is used instead.
                  If Not Date.TryParse(reader.ReadLine(), requestTime) Then requestTime = Now
                  Dim path As String = reader.ReadLine()
                  Dim username As String = Nothing
                  Dim password As String = Nothing
                  ' A leading "$" marks the optional credential pair, which takes two lines. The
                  ' next line after it is the library path line.
                  If path.StartsWith("$") Then
                     username = path.Substring(1)
                     path = reader.ReadLine()
                     ' The password line also carries a "$" prefix, and Substring(1) strips it.
                     password = path.Substring(1)
                     path = reader.ReadLine()
                  End If
                  Dim targetLibraryPath As FolderLocation
                  ' Save always writes a "#" prefix, so a missing prefix leaves the job with no
                  ' library and SaveCompletedJob then skips its library check.
                  If Not path.StartsWith("#") Then
                     targetLibraryPath = FolderLocation.Empty
                  Else
                     targetLibraryPath = New FolderLocation(path.Substring(1))
                  End If
                  Dim sourceUrl As New Url(reader.ReadLine())
                  Dim tempUrl As New Url(reader.ReadLine())
                  Dim targetUrl As New Url(reader.ReadLine())
                  ' CInt on a malformed line throws here. The outer Catch logs it, so the rest of
                  ' the file and the whole resume pass below are skipped.
                  Dim target As DownloadTargetContentType = CType(CInt(reader.ReadLine()), DownloadTargetContentType)
                  Dim category As DownloadCategory = CType(CInt(reader.ReadLine()), DownloadCategory)
                  Dim totalBytesToReceive As Integer
                  Integer.TryParse(reader.ReadLine(), totalBytesToReceive)
                  Dim downloadStatusValue As String = reader.ReadLine()
                  Dim downloadStatus As DownloadState
                  Dim downloadStatusEnum As [Enum] = Nothing
                  ' The status is stored by name. An unknown name falls back to Download so the
                  ' job is retried.
                  If Not EnumHelper.TryParse(GetType(DownloadState), downloadStatusValue, downloadStatusEnum) Then
                     downloadStatus = DownloadState.Download
                  Else
                     downloadStatus = DirectCast(downloadStatusEnum, DownloadState)
                  End If

                  Dim job As New DownloadJob(requestTime, targetLibraryPath, Nothing, sourceUrl, tempUrl, targetUrl, target, category, downloadStatus, totalBytesToReceive, username, password)
                  ' AndAlso binds tighter than OrElse, so Completed jobs are always dropped, while
                  ' Failed jobs are dropped only when their source is a local file.
                  If downloadStatus = DownloadState.Completed OrElse downloadStatus = DownloadState.Failed AndAlso sourceUrl.Scheme = UrlScheme.File Then Continue While
                  Dim fileInfo As FileInfo = Win32.NativeIO.File.GetFileInformation(job.TempUrl)
                  ' The size of the partial temp file becomes the resume offset, e.g. a 3000-byte
                  ' temp file makes the next request ask for the range from byte 3000.
                  If Not fileInfo.Exists Then job.BytesReceived = 0 Else job.BytesReceived = CInt(fileInfo.Length)
                  jobsInQueue.Add(job.JobId, job)
               End While
            End Using
         End Using


         ' Jobs whose episode can no longer be found are collected here and removed after the
         ' loop, because the dictionary cannot change while its Values are being enumerated.
         Dim invalidDownloadsQueue As New List(Of DownloadJob)
         For Each job As DownloadJob In jobsInQueue.Values
            Try
               Select Case job.Category
                  Case DownloadCategory.WebDownload
                     If job.SourceFile Is Nothing Then job.SourceFile = FileManager.GetFile(job.SourceUrl)
                     ' Tagging the media file with the job id lets GetJobFromFile find this job
                     ' again from the file.
                     job.SourceFile(TagCode.FileTempId) = job.JobId.ToString
                  Case DownloadCategory.Subscription
                     job.SourceFile = Nothing
                     ' Podcast jobs are matched to their episode by source URL. The first match
                     ' marks the episode as downloading and rebuilds the target from the
                     ' subscription, since the stored target may be stale.
                     For Each subscription As Subscription In SubscriptionManager.GetSubscriptions
                        For Each episode As PodcastEpisode In subscription.Episodes
                           If episode.Url <> job.SourceUrl Then Continue For
                           episode(TagCode.FileTempId) = job.JobId.ToString
                           job.SourceFile = episode
                           episode.DownloadInitiated = True
                           episode.DownloadDeleted = False
                           job.TargetUrl = SubscriptionManager.GetEpisodeTargetUrl(subscription, episode)
                           Exit For
                        Next
                     Next
                     If job.SourceFile Is Nothing Then invalidDownloadsQueue.Add(job)
               End Select
               ' Offline, each job is only marked Paused (both statements depend on the If) and
               ' stays in the dictionary for a later ResumeDownload.
               If Not ConnectionManager.IsInternetConnected Then job.Paused = True : Continue For
               If job.SourceFile Is Nothing OrElse job.Completed Then Continue For
               ' The size is measured again right before enqueueing so the range request starts
               ' from the file's current length.
               job.DownloadStatus = DownloadState.Queued
               Dim fileInfo As FileInfo = Win32.NativeIO.File.GetFileInformation(job.TempUrl)
               If Not fileInfo.Exists Then job.BytesReceived = 0 Else job.BytesReceived = CInt(fileInfo.Length)
               threadQueue.Enqueue(AddressOf ExecuteDownloadFile, job, job.JobId)
            Catch ex As Exception
               ErrorHandler.LogError(ex)
               job.Exception = ex
               job.DownloadStatus = DownloadState.Failed
            End Try
         Next

         For Each job As DownloadJob In invalidDownloadsQueue
            jobsInQueue.Remove(job.JobId)
         Next

      Catch ex As Exception
         ErrorHandler.LogError(ex)
      End Try
   End Sub
   Public Shared Sub Close()
      ' Passing True aborts the running downloads before the file is written.
      Save(True)
   End Sub

   Public Shared Sub Save(ByVal fromPath As FolderLocation, ByVal toPath As FolderLocation)
      ' Work is aborted first, so no running download keeps writing while the targets below are
      ' rewritten.
      If threadQueue IsNot Nothing Then threadQueue.Abort(5000)
      SyncLock jobsInQueue
         For Each job As DownloadJob In jobsInQueue.Values
            ' Only targets inside fromPath move. Each is rebuilt under toPath from the value the
            ' target url yields for fromPath.
            If fromPath.IsParentOf(job.TargetUrl) Then job.TargetUrl = FileLocation.BuildUrl(toPath, CStr(job.TargetUrl(fromPath)))
         Next
      End SyncLock
      Save(False)
   End Sub
   Private Shared Sub Save(ByVal terminate As Boolean)
      If terminate Then threadQueue.Abort(5000)
      SyncLock jobsInQueue
         Dim url As Url = FileLocation.BuildUrl(Settings.EnvironmentSettings.ApplicationDataPath, "Downloads.dat")
         ' FileMode.Create truncates the file, so it always holds exactly the jobs written below.
         Using fileStream As IO.FileStream = Win32.NativeIO.File.OpenWriteStream(url, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 4096, False)
            Using writer As New IO.StreamWriter(fileStream)
               For Each job As DownloadJob In jobsInQueue.Values
                  ' Finished and deleted jobs are not persisted, which is why Initialise never
                  ' sees them again.
                  If job.Completed OrElse job.Deleted Then Continue For
                  writer.WriteLine(job.RequestTime.ToString)
                  ' Both credential lines depend on the If, so a job either has both lines or
                  ' neither, matching the reader in Initialise.
                  If job.Username IsNot Nothing Then writer.WriteLine("$" & job.Username) : writer.WriteLine("$" & job.Password)
                  writer.WriteLine("#" & job.TargetLibraryPath.ToString)
                  writer.WriteLine(job.SourceUrl.ToString)
                  writer.WriteLine(job.TempUrl.ToString)
                  writer.WriteLine(job.TargetUrl.ToString)
                  writer.WriteLine(CInt(job.Target))
                  writer.WriteLine(CInt(job.Category))
                  writer.WriteLine(job.TotalBytesToReceive.ToString)
                  ' Written as the enum name, which Initialise parses back with
                  ' EnumHelper.TryParse.
                  writer.WriteLine(job.DownloadStatus.ToString)
               Next
            End Using
         End Using
      End SyncLock
   End Sub

#End Region

   ''' <summary>
   ''' Returns a fresh list each call, leaving out Completed and Deleted jobs but keeping paused and
   ''' failed ones.
   ''' </summary>
   Public Shared ReadOnly Property QueuedJobs() As List(Of DownloadJob)
      Get
         Dim jobs As New List(Of DownloadJob)
         For Each job As DownloadJob In jobsInQueue.Values
            If job.DownloadStatus = DownloadState.Completed OrElse job.DownloadStatus = DownloadState.Deleted Then Continue For
            jobs.Add(job)
         Next
         Return jobs
      End Get
   End Property

   ''' <summary>
   ''' With activeJobsOnly False, this counts every job that is neither Completed nor Deleted.
   ''' Callers use the True form to decide whether JobsActive must be cleared.
   ''' </summary>
   Public Shared Function GetNumberOfJobsInProgress(ByVal activeJobsOnly As Boolean) As Integer
      Dim jobCount As Integer
      SyncLock jobsInQueue
         For Each job As DownloadJob In jobsInQueue.Values
            If job.DownloadStatus = DownloadState.Completed OrElse job.DownloadStatus = DownloadState.Deleted Then Continue For
            ' With activeJobsOnly, only unpaused jobs in the Download state are counted.
            If activeJobsOnly AndAlso (job.DownloadStatus <> DownloadState.Download OrElse job.Paused) Then Continue For
            jobCount += 1
         Next
      End SyncLock
      Return jobCount
   End Function

#Region "GetDownloadJob & GetDownloadState"
   Public Shared Function GetJobFromFile(ByVal file As MediaFile) As DownloadJob
      Dim jobId As Integer
      ' A file with no number in its FileTempId tag has no job, so Nothing is returned rather than
      ' an exception.
      If Not Integer.TryParse(file(TagCode.FileTempId), jobId) Then Return Nothing
      Return GetQueuedJob(jobId)
   End Function

   Public Shared Function GetJobStatus(ByVal jobId As Integer) As DownloadState
      Dim download As DownloadJob = Nothing
      ' Unknown ids give DownloadState.Unknown instead of throwing.
      If Not jobsInQueue.TryGetValue(jobId, download) Then Return DownloadState.Unknown
      Return download.DownloadStatus
   End Function
   ''' <summary>
   ''' Returns the status of the first job whose source URL matches, or Unknown when none does.
   ''' </summary>
   Public Shared Function GetJobStatus(ByVal sourceUrl As Url) As DownloadState
      For Each download As DownloadJob In jobsInQueue.Values
         If download.SourceUrl = sourceUrl Then Return download.DownloadStatus
      Next
      Return DownloadState.Unknown
   End Function

   ''' <summary>
   ''' Stops at the first file whose job is activated; an empty list gives False.
   ''' </summary>
   Public Shared Function IsAnyFilesDownloading(ByVal files As IList(Of MediaFile)) As Boolean
      Using enumerator As IEnumerator(Of MediaFile) = files.GetEnumerator
         While enumerator.MoveNext
            Dim download As DownloadJob = DownloadManager.GetJobFromFile(enumerator.Current)
            If download IsNot Nothing AndAlso download.IsDownloadActivated Then
               Return True
            End If
         End While

         Return False
      End Using
   End Function

   ''' <summary>
   ''' Same scan as above, but it tests for a job that has finished.
   ''' </summary>
   Public Shared Function IsAnyFilesCompletedDownload(ByVal files As IList(Of MediaFile)) As Boolean
      Using enumerator As IEnumerator(Of MediaFile) = files.GetEnumerator
         While enumerator.MoveNext
            Dim download As DownloadJob = DownloadManager.GetJobFromFile(enumerator.Current)
            If download IsNot Nothing AndAlso download.Completed Then
               Return True
            End If
         End While

         Return False
      End Using
   End Function
   Private Shared Function GetQueuedJob(ByVal jobId As Integer) As DownloadJob
      Dim download As DownloadJob = Nothing
      If Not jobsInQueue.TryGetValue(jobId, download) Then Return Nothing
      Return download
   End Function
#End Region


#Region "RemoveFromQueue"
   Public Shared Sub RemoveQueuedJob(ByVal jobId As Integer)
      Dim job As DownloadJob = GetQueuedJob(jobId)
      If job Is Nothing Then Return
      ' Both statements depend on the first If: an unfinished job's thread-queue work is aborted,
      ' and then its partial temp file is deleted. A finished job keeps its files.
      If Not job.Completed Then threadQueue.Abort(job.JobId, -1) : If Win32.NativeIO.File.Exists(job.TempUrl) Then MassStorage.DeleteFile(job.TempUrl)
      SyncLock jobsInQueue
         jobsInQueue.Remove(jobId)
      End SyncLock

      job.DownloadStatus = DownloadState.Deleted
      ' A removed podcast download resets the episode flags so the subscription shows it as
      ' deleted, not as pending.
      If job.Target = DownloadTargetContentType.Podcasts Then
         Dim podcast As PodcastEpisode = DirectCast(job.SourceFile, PodcastEpisode)
         podcast.DownloadInitiated = False
         podcast.DownloadDeleted = True
         SubscriptionManager.ReplaceEpisode(job.SourceFile.Url, podcast)
         FileManager.UpdateCache(podcast)
      End If

      ' Saving after removal keeps the job from coming back on the next Initialise.
      Save(False)
      RaiseEvent DownloadStatusChanged(job)

      ' If any remaining job is still downloading unpaused, the method returns here and JobsActive
      ' stays true.
      SyncLock jobsInQueue
         For Each runningJob As DownloadJob In jobsInQueue.Values
            If runningJob.Paused OrElse Not runningJob.IsDownloadActivated Then Continue For
            Return
         Next
      End SyncLock

      JobsActive = False
      RaiseEvent DownloadManagerStatusChanged()
   End Sub
#End Region

#Region "Pause & Resume"
   Private Shared Sub PauseDownload(ByVal job As DownloadJob)
      ' Pausing an already paused or inactive job does nothing. The download loop notices the flag
      ' at its next chunk.
      If job.Paused OrElse Not job.IsDownloadActivated Then Return
      job.Paused = True

      ' Same check as in RemoveQueuedJob: JobsActive is cleared only once no unpaused, activated
      ' job remains.
      SyncLock jobsInQueue
         For Each runningJob As DownloadJob In jobsInQueue.Values
            If runningJob.Paused OrElse Not runningJob.IsDownloadActivated Then Continue For
            Return
         Next
      End SyncLock

      JobsActive = False
      RaiseEvent DownloadManagerStatusChanged()
   End Sub
   Public Shared Sub ResumeDownload(ByVal job As DownloadJob)
      job.Paused = False
      Try
         ' The resume offset is reset from the temp file so the range request continues where the
         ' file ends, or starts over if it is gone.
         If Not StorageManager.FileExists(job.TempUrl) Then job.BytesReceived = 0 Else job.BytesReceived = CInt(StorageManager.GetFileInfo(job.TempUrl).Length)
         threadQueue.Enqueue(AddressOf ExecuteDownloadFile, job, job.JobId)
         ' Both statements depend on the If, so the status event fires only when the flag actually
         ' changes.
         If Not JobsActive Then JobsActive = True : RaiseEvent DownloadManagerStatusChanged()
      Catch ex As Threading.ThreadAbortException
      Catch ex As Exception
         ErrorHandler.LogError(ex)
         job.Exception = ex
         job.DownloadStatus = DownloadState.Failed
         RaiseEvent DownloadStatusChanged(job)
      End Try
   End Sub
#End Region


#Region "Queue & Download"
   ''' <summary>
   ''' Only the first job with the same source URL is examined. If it is still live it is reused
   ''' with the new target, target type and category, and is returned without being enqueued again.
   ''' If it is completed or failed it is removed and a new job is made.
   ''' </summary>
   Public Shared Function QueueFile(ByVal file As MediaFile, ByVal sourceUrl As Url, ByVal targetUrl As Url, ByVal target As DownloadTargetContentType, ByVal category As DownloadCategory, ByVal username As String, ByVal password As String) As DownloadJob
      Dim job As DownloadJob = Nothing
      SyncLock jobsInQueue
         For Each existingJob As DownloadJob In jobsInQueue.Values
            If existingJob.SourceUrl <> sourceUrl Then Continue For
            If Not existingJob.Completed AndAlso existingJob.DownloadStatus <> DownloadState.Failed Then
               job = existingJob : job.Target = target : job.TargetUrl = targetUrl : job.Category = category
            Else
               jobsInQueue.Remove(existingJob.JobId)
            End If
            Exit For
         Next
      End SyncLock

      If job Is Nothing Then
         Dim tempPath As FolderLocation = FolderLocation.BuildPath(Settings.EnvironmentSettings.ApplicationDataPath, "Downloads")
         Dim filename As String = targetUrl.FilenameWithoutExtension
         Dim extension As String = targetUrl.FilenameExtension
         ' Trims the name so folder, name and extension total at most 258 characters. For example,
         ' a 200-character folder, an 80-character name and a 4-character extension total 284, so
         ' the name is cut to 258 - 200 - 4 = 54.
         If tempPath.Location.Length + filename.Length + extension.Length > 258 Then filename = filename.Substring(0, 258 - tempPath.Location.Length - extension.Length)
         Dim tempUrl As Url = FileLocation.BuildUrl(tempPath, filename & extension)

         ' An old temp file is deleted first. Only if it still exists afterwards is a tick-count
         ' suffix added to the name, so the new download never appends to stale data.
         If Win32.NativeIO.File.Exists(tempUrl) Then MassStorage.DeleteFile(tempUrl) : If Win32.NativeIO.File.Exists(tempUrl) Then tempUrl.Filename &= "_" & DateTime.UtcNow.Ticks.ToString
         ' The job records the current library root, which SaveCompletedJob later compares
         ' against.
         job = New DownloadJob(Now, Library.RootFolderPath, file, sourceUrl, tempUrl, targetUrl, target, category, DownloadState.Queued, username, password)
         job.TotalBytesToReceive = file.FileSizeInBytes
         file(TagCode.FileTempId) = job.JobId.ToString
         SyncLock jobsInQueue
            jobsInQueue.Add(job.JobId, job)
         End SyncLock
         RaiseEvent NewFileDownloading(job)
         ' Saved before enqueueing so the job is on disk even if the download never starts.
         Save(False)
         threadQueue.Enqueue(AddressOf ExecuteDownloadFile, job, job.JobId)
      End If
      Return job
   End Function

   Private Shared Sub ExecuteDownloadFile(ByVal parameters As Object)
      Try
         Dim job As DownloadJob = DirectCast(parameters, DownloadJob)
         Dim url As Url = job.SourceUrl
         ' When the server reports a length and the temp file already holds at least that many
         ' bytes, the job is finished without downloading anything.
         Dim requestedContentLengthBytes As Long = HttpSession.RequestContentLength(url, CType(2500, Duration))
         If requestedContentLengthBytes > 0 AndAlso job.BytesReceived >= requestedContentLengthBytes Then SaveCompletedJob(job) : Return
         ' A job paused while it waited in the queue exits before it is marked as started.
         If job.Paused Then Return
         job.SetStartDownload()
         RaiseEvent DownloadStatusChanged(job)
         If Not JobsActive Then JobsActive = True : RaiseEvent DownloadManagerStatusChanged()
         ' The loop repeats only for redirects that are followed by hand; every other path ends it
         ' with Exit Do.
         Do
            Try
               Dim request As HttpWebRequest = DirectCast(WebRequest.Create(CStr(url)), HttpWebRequest)
               If ConnectionManager.UseProxy Then request.Proxy = ConnectionManager.Proxy
               request.AllowAutoRedirect = True
               If job.Username IsNot Nothing Then
                  ' With credentials, redirects are followed by hand so each hop can be checked.
                  ' Credentials are attached only when the current URL has the same scheme and
                  ' server as the original source.
                  request.AllowAutoRedirect = False
                  If IsSameOrigin(job.SourceUrl, url) Then request.Credentials = New NetworkCredential(job.Username, job.Password)
               End If
               ' A positive offset sends a Range header so the server can continue from the end of
               ' the temp file.
               If job.BytesReceived > 0 Then request.AddRange(CInt(job.BytesReceived))
               request.Method = "GET"
               request.Accept = "*/*"
               request.UserAgent = "Mozilla/5.0 (compatible; MSIE 10.0; Windows NT 6.1; Trident/6.0)"
               request.Timeout = 20000

               Try
                  Using response As HttpWebResponse = DirectCast(request.GetResponse, HttpWebResponse)
                     If Not request.AllowAutoRedirect AndAlso (response.StatusCode = HttpStatusCode.MovedPermanently OrElse response.StatusCode = HttpStatusCode.Found OrElse response.StatusCode = HttpStatusCode.SeeOther OrElse response.StatusCode = HttpStatusCode.TemporaryRedirect) Then
                        ' The Location header is resolved against the current URL, so relative
                        ' redirects work, and the loop then sends a new request.
                        url = New Url(New Uri(New Uri(CStr(url)), response.Headers("Location")).AbsoluteUri)
                        Continue Do
                     End If

                     ' Anything other than 206 Partial Content means the server sent the whole
                     ' file, so the offset goes back to 0 and the temp file is recreated, not
                     ' appended to.
                     If response.StatusCode <> HttpStatusCode.PartialContent Then job.BytesReceived = 0
                     If response.ContentLength <= 0 Then
                        job.TotalBytesToReceive = job.SourceFile.FileSizeInBytes
                     Else
                        ' For example, resuming at 1000 bytes with a 206 response of length 4000
                        ' gives a total of 5000, which is also stored as the file size. A 200
                        ' response of length 5000 gives 0 + 5000.
                        job.TotalBytesToReceive = job.BytesReceived + CInt(response.ContentLength)
                        job.SourceFile.FileSizeInBytes = job.TotalBytesToReceive
                     End If
                     Dim fileMode As IO.FileMode = If(job.BytesReceived = 0, IO.FileMode.Create, IO.FileMode.Append)
                     Using responseStream As IO.Stream = response.GetResponseStream()
                        Using stream As IO.Stream = StorageManager.OpenWriteStream(job.TempUrl, fileMode, 65536)
                           Dim buffer As Byte() = New Byte(65535) {}
                           While True
                              ' The pause flag is checked once per 64 KiB read, so a pause takes
                              ' effect within one chunk and leaves a partial temp file for
                              ' resuming.
                              If job.Paused Then Exit While
                              Dim bytesRead As Integer = responseStream.Read(buffer, 0, 65536)
                              If bytesRead = 0 Then Exit While
                              stream.Write(buffer, 0, bytesRead)
                              job.BytesReceived += bytesRead
                           End While
                        End Using
                     End Using
                  End Using
                  ' A paused job is not finalised. Its partial file stays for ResumeDownload.
                  If Not job.Paused Then SaveCompletedJob(job)
               Catch ex As Threading.ThreadAbortException
                  ' On a thread abort the request is aborted before the outer handler leaves the
                  ' loop.
                  request.Abort()
               End Try
               Exit Do
            Catch ex As Threading.ThreadAbortException
               Exit Do
            Catch ex As Exception
               ' WebExceptions are not logged here but are still stored on the job and marked
               ' Failed, like any other error.
               If Not TypeOf ex Is WebException Then ErrorHandler.LogMessage("download failed: url=" & url & ",ex=" & ex.Message)
               job.Exception = ex
               job.DownloadStatus = DownloadState.Failed
               If GetNumberOfJobsInProgress(True) = 0 Then JobsActive = False : RaiseEvent DownloadManagerStatusChanged()
               RaiseEvent DownloadStatusChanged(job)
               Exit Do
            End Try
         Loop
      Catch ex As Exception
         ErrorHandler.LogError(ex)
      End Try
   End Sub


   Private Shared Sub SaveCompletedJob(ByVal job As DownloadJob)
      ' A job queued under a different library root is paused and saved, not moved into the
      ' current library. A job with no library path skips this check.
      If Not job.TargetLibraryPath.IsEmpty AndAlso job.TargetLibraryPath <> Library.RootFolderPath Then PauseDownload(job) : Save(False) : Return
      If Not Win32.NativeIO.File.Exists(job.TempUrl) Then
         job.DownloadStatus = DownloadState.Failed
      Else
         ' The finished file is a clone of the source metadata that points at the temp file, and
         ' it is moved to its final place below.
         job.TargetFile = job.SourceFile.CloneAs(job.TempUrl, False)
         job.TargetFile(TagCode.StatusAlert) = ""
         ' Files with a download-url tag have their artwork cleared and are then synchronised
         ' (both statements depend on the If).
         If job.TargetFile(TagCode.FileDownloadUrl).Length > 0 Then job.TargetFile.Artwork.Clear() : FileManager.Synchronise(job.TargetFile, True)
         job.TargetFile.Status = MediaFileStatus.Opened
         ' An existing target is never overwritten. A suffix in the form name_yyyyMMdd_HHmmss is
         ' added using invariant-culture digits.
         If StorageManager.FileExists(job.TargetUrl) Then job.TargetUrl.Filename = job.TargetUrl.FilenameWithoutExtension & "_" & Now.ToString("yyyyMMdd_HHmmss", Globalization.CultureInfo.InvariantCulture) & job.TargetUrl.FilenameExtension
         Select Case job.Target
            Case DownloadTargetContentType.Library
               ' When the library keeps itself organised the file is not moved here, and
               ' MoveToLibrary is left to place it.
               If Not Library.KeepOrganised Then FileManager.MoveFile(job.TargetFile, job.TargetUrl)
               If File.IsAudioBookFile(job.TargetFile) Then
                  FileManager.MoveToLibrary(MediaCategory.AudioBook, job.TargetFile, False, Nothing)
               ElseIf File.IsVideoFile(job.TargetUrl) Then
                  FileManager.MoveToLibrary(MediaCategory.Video, job.TargetFile, False, Nothing)
               Else
                  FileManager.MoveToLibrary(MediaCategory.Music, job.TargetFile, False, Nothing)
               End If

            Case DownloadTargetContentType.Podcasts
               Dim episode As PodcastEpisode = DirectCast(job.TargetFile, PodcastEpisode)
               ' Tags are reloaded from the downloaded file only when its codec is recognised. The
               ' feed's title still wins if it is non-empty.
               If File.GetCodec(episode) <> FileCodec.Unknown Then
                  Dim originalTitle As String = episode(TagCode.Title)
                  episode.Load(False)
                  If originalTitle.Length > 0 Then episode(TagCode.Title) = originalTitle
               End If
               Dim subscription As Subscription = SubscriptionManager.GetSubscription(episode.SubscriptionId)
               If subscription IsNot Nothing Then
                  ' The subscription's author fills an empty artist, or replaces it when the
                  ' subscription overrides episode authors. The album is always the subscription
                  ' name.
                  If episode(TagCode.Artist).Length = 0 OrElse subscription.OverrideEpisodeAuthor Then episode(TagCode.Artist) = subscription.Author
                  episode(TagCode.Album) = subscription.Name
               End If
               episode(TagCode.RememberPlaybackPosition) = "0"
               ' With a naming template, the target is rebuilt from the reloaded tags before the
               ' unique-name step below.
               If Library.Settings.Subscriptions.NamingTemplate.Length > 0 Then job.TargetUrl = SubscriptionManager.GetEpisodeTargetUrl(subscription, episode)
               episode.HasBeenPlayed = False
               episode.DownloadUrl = job.TargetUrl
               episode.DownloadDeleted = False
               job.TargetUrl = FileHelper.GetUniqueUrl(job.TargetUrl)
               FileManager.MoveFile(job.TargetFile, job.TargetUrl)
               ' Tag changes are written back into the file only for audio targets.
               If File.IsAudioFile(job.TargetUrl) Then FileManager.SaveFile(New FileSaveInformation(episode, -1, False), False)
               SubscriptionManager.ReplaceEpisode(job.SourceFile.Url, episode)
               FileManager.UpdateCache(episode)

            Case DownloadTargetContentType.Inbox
               FileManager.MoveFile(job.TargetFile, job.TargetUrl)
               FileManager.MoveToLibrary(MediaCategory.Inbox, job.TargetFile, False, Nothing)

            Case Else
               FileManager.MoveFile(job.TargetFile, job.TargetUrl)
         End Select

         job.TargetFile.RefreshFileProperties()
         FileManager.UpdateCache(job.TargetFile)
         ' Completed is set only after the move and cache update succeed. An exception above
         ' leaves the job's status as it was, and the caller handles it.
         job.DownloadStatus = DownloadState.Completed
      End If
      Save(False)
      If GetNumberOfJobsInProgress(True) = 0 Then JobsActive = False : RaiseEvent DownloadManagerStatusChanged()
      RaiseEvent DownloadStatusChanged(job)
   End Sub

   ''' <summary>
   ''' Fetches a whole resource into memory outside the job queue. Any exception yields Nothing, so
   ''' callers cannot tell a failure from an empty result by exceptions.
   ''' </summary>
   Public Shared Function DownloadData(ByVal sourceUrl As Url) As BufferedData
      Dim session As New HttpSession(-1)
      Try
         Return session.RequestData(sourceUrl)
      Catch ex As Exception
         Return Nothing
      End Try
   End Function
   ''' <summary>
   ''' Same as the overload above, but it forwards progress notifications with the caller's
   ''' parameters.
   ''' </summary>
   Public Shared Function DownloadData(ByVal sourceUrl As Url, ByVal progressChangeHandler As ProgressChangeDelegate, ByVal callerParameters As Object) As BufferedData
      Dim session As New HttpSession(-1)
      session.ProgressChangeHandler = progressChangeHandler
      session.ProgressChangeCallerParameters = callerParameters
      Try
         Return session.RequestData(sourceUrl)
      Catch ex As Exception
         Return Nothing
      End Try
   End Function

   ''' <summary>
   ''' Compares scheme, host and port without case, e.g. https and http on the same host differ. An
   ''' unparsable URL counts as a different origin.
   ''' </summary>
   Private Shared Function IsSameOrigin(ByVal first As Url, ByVal second As Url) As Boolean
      Dim firstUri As Uri = Nothing
      Dim secondUri As Uri = Nothing
      If Not Uri.TryCreate(CStr(first), UriKind.Absolute, firstUri) OrElse Not Uri.TryCreate(CStr(second), UriKind.Absolute, secondUri) Then Return False
      Return Uri.Compare(firstUri, secondUri, UriComponents.SchemeAndServer, UriFormat.Unescaped, StringComparison.OrdinalIgnoreCase) = 0
   End Function

   ''' <summary>
   ''' Accepts a server certificate only when SslPolicyErrors reports no errors at all.
   ''' </summary>
   Private Shared Function ServerCertificateValidationCallback(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
      Return sslPolicyErrors = SslPolicyErrors.None
   End Function
#End Region
End Class

End Namespace
