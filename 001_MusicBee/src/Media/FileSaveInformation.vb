Imports System.Collections.Generic

Namespace Media
   ''' <summary>
   ''' Contains information about a scheduled save
   ''' </summary>
   Friend Structure FileSaveInformation
      ''' <summary>
      ''' This is a structure, so assignments copy the fields; the MediaFile and list fields still
      ''' refer to the same objects.
      ''' </summary>
      Public BatchId As Integer
      Public OriginalFile As MediaFile
      Public [File] As MediaFile
      Public DisableAutoOrganise As Boolean
      Public SaveArtworkOnly As Boolean
      Public PromptFailure As Boolean
      Public UpdatedFields As TagCode()
      Public UpdatedTags As List(Of TagValuePair)
      Public UpdatedTagsFormat As TagFormat
      Public Pictures As List(Of Picture)
      Public DisableFileUpdate As Boolean
      Public ShowFilesUpdatedCount As Boolean
      
      ''' <summary>
      ''' Initialises a new instance of a <see cref="FileSaveInformation"/> object
      ''' </summary>
      ''' <param name="file">File to save</param>
      ''' <param name="batchId">Id of the batch to which this save will be part of</param>
      ''' <param name="promptFailure">True to display a prompt if a failure occurs</param>
      Public Sub New(file As MediaFile, Optional batchId As Integer = -1, Optional promptFailure As Boolean = False)
         Me.BatchId = batchId
         ' Only saves that belong to an undo batch show the files-updated count.
         Me.ShowFilesUpdatedCount = batchId <> -1
         Dim cachedFile As MediaFile = Nothing
         ' Snapshots the cached tags before the save. This stays Nothing for uncached files, and
         ' SaveTags then falls back to the cache or an empty file.
         If FileManager.TryGetFile(file.Url, cachedFile) Then Me.OriginalFile = cachedFile.Clone()
         Me.File = file
         Me.PromptFailure = promptFailure

      End Sub
      ''' <summary>
      ''' Initialises a new instance of a <see cref="FileSaveInformation"/> object
      ''' </summary>
      ''' <param name="file">File to save</param>
      ''' <param name="pictures">Embedded artwork</param>
      ''' <param name="batchId">Id of the batch to which this save will be part of</param>
      ''' <param name="promptFailure">True to display a prompt if a failure occurs</param>
      Public Sub New(file As MediaFile, pictures As List(Of Picture), Optional batchId As Integer = -1, Optional promptFailure As Boolean = False)
         Me.New(file, batchId, promptFailure)
         Me.Pictures = pictures
      End Sub

      Public ReadOnly Property IsRatingChange As Boolean
         Get
            ' True only when Rating is the single updated field.
            Return UpdatedFields IsNot Nothing AndAlso UpdatedFields.Length = 1 AndAlso UpdatedFields(0) = TagCode.Rating
         End Get
      End Property

   End Structure

End Namespace
