' Keeps a cache of per-row pictures for a virtual list grid, plus light wrappers for items,
' subitems and the selected-index set. Before each paint, OnDrawGridStarting finds the picture top
' rows within the drawn range widened by a fraction of a page, evicts cache entries outside it,
' gives new rows a slot, and queues those the synchronous hook did not fill. OnDrawGridEnding then
' runs RetrievePictures, which drains the queue, fills slots and repaints pictures still on
' screen. retrievePicturesList guards the queue and worker count, and pictureCacheLock guards the
' cache and the in-flight sets. A picture evicted while being retrieved is parked rather than
' released, and the worker releases it when retrieval ends.
Namespace Controls

	Partial Friend Class ListView
		Inherits Win32Control
		Implements ISelectablePanel

		Partial Protected Class ListViewGrid
			Inherits Panel
			Implements ISelectablePanel
		End Class

		Protected Class VirtualListViewGrid
			Inherits ListView.ListViewGrid

			''' <summary>
			''' Fraction of a page (ItemsPerPageRoundedUp) added on each side of the drawn rows
			''' before deciding what to cache; e.g. 30 rows per page gives CInt(19.8) = 20 extra
			''' rows above and below.
			''' </summary>
			Protected pictureCacheSizeFactor As Double = 0.66
			''' <summary>
			''' When set, OnDrawItem draws no pictures; caching and retrieval still run.
			''' </summary>
			Protected doNotShowPicture As Boolean = False
			''' <summary>
			''' How many further distinct picture top rows past the widened range are queued for
			''' look-ahead; 0 turns look-ahead off.
			''' </summary>
			Protected lookAheadCount As Int32 = 0
			''' <summary>
			''' Keyed by picture top row index and guarded by pictureCacheLock; Nothing means
			''' caching is off, which most callers check first.
			''' </summary>
			Private pictureCache As Dictionary(Of Integer, ListView.VirtualListViewGrid.CachedPicture)
			Private ReadOnly pictureCacheLock As New Object
			''' <summary>
			''' Hands out picture slots through Allocate and takes them back through Release;
			''' created and disposed together with pictureCache.
			''' </summary>
			Private pictureList As ImageList
			''' <summary>
			''' Number of RetrievePictures runs in progress, read and changed only under the
			''' retrievePicturesList lock.
			''' </summary>
			Private retrievePicturesAliveCount As Integer = 0
			''' <summary>
			''' Queue of rows waiting for retrieval; the list itself is also the lock for the queue
			''' and retrievePicturesAliveCount.
			''' </summary>
			Private ReadOnly retrievePicturesList As New List(Of ListView.VirtualListViewGrid.PictureRowMapping)
			''' <summary>
			''' Pictures a worker is filling outside the cache lock; eviction must not release these
			''' slots.
			''' </summary>
			Private ReadOnly retrievingPictures As New HashSet(Of ListView.VirtualListViewGrid.CachedPicture)
			''' <summary>
			''' Pictures evicted while in retrievingPictures; the worker releases their slot after
			''' retrieval and skips repainting them.
			''' </summary>
			Private ReadOnly evictedRetrievingPictures As New HashSet(Of ListView.VirtualListViewGrid.CachedPicture)

			Public Sub New(ByVal parent As ListView)
				MyBase.New(parent)
			End Sub

			''' <summary>
			''' Emptying the queue first makes a running worker exit at its next dequeue.
			''' </summary>
			Protected Overrides Sub Dispose(ByVal disposing As Boolean)
				SyncLock retrievePicturesList
					retrievePicturesList.Clear()
				End SyncLock
				If (Me.pictureList IsNot Nothing) Then
					Me.pictureList.Dispose()
				End If
				MyBase.Dispose(disposing)
			End Sub

			''' <summary>
			''' The queue and cache are keyed by row index, so they are emptied along with the
			''' grid's rows.
			''' </summary>
			Public Overrides Sub Clear(Optional resetTopIndex As Boolean = True)
				MyBase.Clear(resetTopIndex)
				Me.ResetPictureCache()
			End Sub

			''' <summary>
			''' Empties the queue before the cache, so no queued row points to an entry that is then
			''' removed.
			''' </summary>
			Protected Sub ResetPictureCache()
				SyncLock retrievePicturesList
					retrievePicturesList.Clear()
				End SyncLock
				Me.ClearPictureCache()
			End Sub

			''' <summary>
			''' With the cache empty, the next paint's OnDrawGridStarting allocates and retrieves
			''' every picture in range again.
			''' </summary>
			Public Sub RedrawPictures()
				Me.ClearPictureCache()
				MyBase.Invalidate()
			End Sub

			''' <summary>
			''' Returns every cached slot to pictureList except those being retrieved, which are
			''' parked for the worker; does nothing when caching is off.
			''' </summary>
			Private Sub ClearPictureCache()
				SyncLock Me.pictureCacheLock
					If Not (Me.pictureCache Is Nothing) Then
						Dim picture As ListView.VirtualListViewGrid.CachedPicture
						For Each picture In Me.pictureCache.Values
							If Me.retrievingPictures.Contains(picture) Then
								Me.evictedRetrievingPictures.Add(picture)
							Else
								Me.pictureList.Release(picture.Image)
							End If
						Next
						Me.pictureCache.Clear()
					End If
				End SyncLock
			End Sub

			''' <summary>
			''' Returns only the ids that were found and removed, in input order; ids not cached,
			''' and repeats of one already removed, are skipped.
			''' </summary>
			Protected Function RemoveFromPictureCache(ByVal pictureIds As IEnumerable(Of Integer)) As List(Of Integer)
				Dim removedIds As List(Of Integer) = New List(Of Integer)
				SyncLock Me.pictureCacheLock
					If Not (Me.pictureCache Is Nothing) Then
						For Each current As Integer In pictureIds
							Dim picture As ListView.VirtualListViewGrid.CachedPicture = Nothing
							If Me.pictureCache.TryGetValue(current, picture) Then
								removedIds.Add(current)
								Me.pictureCache.Remove(current)
								If Me.retrievingPictures.Contains(picture) Then
									Me.evictedRetrievingPictures.Add(picture)
								Else
									Me.pictureList.Release(picture.Image)
								End If
							End If
						Next
					End If
				End SyncLock
				Return removedIds
			End Function

			''' <summary>
			''' Disabling drops the cache and image list (no-op if already off); enabling from off
			''' creates both; enabling with a different size resets and resizes; the same size
			''' resets only when reset is True. pictureSize defaults to an empty Size.
			''' </summary>
			Protected Sub SetPictureCaching(ByVal enabled As Boolean, Optional reset As Boolean = False, Optional pictureSize As System.Drawing.Size = Nothing)
				SyncLock Me.pictureCacheLock
					If (enabled = False) Then
						If Not (Me.pictureCache Is Nothing) Then
							Me.pictureCache = Nothing
							Me.pictureList.Dispose()
							Me.pictureList = Nothing
							Return
						End If
					ElseIf (Me.pictureCache Is Nothing) Then
						Me.pictureCache = New Dictionary(Of Integer, ListView.VirtualListViewGrid.CachedPicture)
						Me.pictureList = New ImageList
						Me.pictureList.PictureSize = pictureSize
					ElseIf Not pictureSize.Equals(Me.pictureList.PictureSize) Then
						Me.ResetPictureCache()
						Me.pictureList.PictureSize = pictureSize
					ElseIf reset Then
						Me.ResetPictureCache()
					End If
				End SyncLock
			End Sub

			''' <summary>
			''' Fills missing entries on the calling thread under the cache lock: the quick hook
			''' first, then the full retrieval; rows already cached are untouched. pictureCache is
			''' used without a check, so caching must be enabled.
			''' </summary>
			Protected Sub ReloadPictureCache(ByVal pictureIds As IEnumerable(Of Integer))
				SyncLock Me.pictureCacheLock
					For Each current As Integer In pictureIds
						If Not Me.pictureCache.ContainsKey(current) Then
							Dim picture As ListView.VirtualListViewGrid.CachedPicture = New ListView.VirtualListViewGrid.CachedPicture(Me.pictureList.Allocate())
							If Not Me.OnTryRetrievePicture(current, picture, -1, -1) Then
								Me.OnRetrievePicture(current, picture)
							End If
							Me.pictureCache.Add(current, picture)
						End If
					Next
				End SyncLock
			End Sub

			''' <summary>
			''' Rebuilds the cache and the retrieval queue for the rows about to be painted; the
			''' original range is kept as the visible range for OnTryRetrievePicture.
			''' </summary>
			Protected Overrides Sub OnDrawGridStarting(ByVal rowStartIndex As Integer, ByVal rowEndIndex As Integer)
				If (Not Me.pictureCache Is Nothing) Then
					Dim visibleStartIndex As Integer = rowStartIndex
					Dim visibleEndIndex As Integer = rowEndIndex
					' Widened range is clamped to 0..ItemCount-1; e.g. rows 40-69 at 30 rows per
					' page become 20-89.
					rowStartIndex = (rowStartIndex - CInt(CDbl(Me.ItemsPerPageRoundedUp) * Me.pictureCacheSizeFactor))
					If (rowStartIndex < 0) Then
						rowStartIndex = 0
					End If
					rowEndIndex = (rowEndIndex + CInt(CDbl(Me.ItemsPerPageRoundedUp) * Me.pictureCacheSizeFactor))
					If (rowEndIndex >= Me.ItemCount) Then
						rowEndIndex = (Me.ItemCount - 1)
					End If
					' Maps each picture top row to the first row in range that shows it, so a
					' picture spanning rows is handled once; e.g. top row 10 seen first at row 20
					' maps 10 to 20.
					Dim drawRows As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)
					' Ends as the top row of the last new picture found in range, so look-ahead
					' does not count that picture again.
					Dim lastPictureTopRowIndex As Integer = -1
					Dim rowIndex As Integer = rowStartIndex
					Dim lastRowIndex As Integer = rowEndIndex
					While rowIndex <= lastRowIndex
						Dim pictureTopRowIndex As Integer = Me.GetPictureTopRowIndex(rowIndex)
						If (pictureTopRowIndex <> -1 AndAlso Not drawRows.ContainsKey(pictureTopRowIndex)) Then
							lastPictureTopRowIndex = pictureTopRowIndex
							drawRows.Add(pictureTopRowIndex, rowIndex)
						End If
						rowIndex += 1
					End While
					SyncLock Me.retrievePicturesList
						' Rows still queued from the previous pass are remembered, so if still in
						' range and already cached they are queued again when the queue is
						' rebuilt.
						Dim pendingTopRows As HashSet(Of Integer) = New HashSet(Of Integer)
						Dim index As Integer = 0
						While index <= Me.retrievePicturesList.Count - 1
							pendingTopRows.Add(Me.retrievePicturesList(index).TopRowIndex)
							index += 1
						End While
						Me.retrievePicturesList.Clear()
						Dim pictureRowMappings As List(Of ListView.VirtualListViewGrid.PictureRowMapping) = New List(Of ListView.VirtualListViewGrid.PictureRowMapping)
						SyncLock Me.pictureCacheLock
							Dim removedKeys As List(Of Integer) = New List(Of Integer)
							' Evicts entries outside the widened range; in-flight pictures are
							' parked instead of released. Keys are collected first because the
							' dictionary cannot change during enumeration.
							For Each current As KeyValuePair(Of Integer, ListView.VirtualListViewGrid.CachedPicture) In Me.pictureCache
								Dim key As Integer = current.Key
								If Not drawRows.ContainsKey(key) Then
									Dim value As ListView.VirtualListViewGrid.CachedPicture = current.Value
									If Me.retrievingPictures.Contains(value) Then
										Me.evictedRetrievingPictures.Add(value)
									Else
										Me.pictureList.Release(value.Image)
									End If
									removedKeys.Add(key)
								End If
							Next
							For Each removedKey As Integer In removedKeys
								Me.pictureCache.Remove(removedKey)
							Next
							For Each drawRow As KeyValuePair(Of Integer, Integer) In drawRows
								Dim mapping As ListView.VirtualListViewGrid.PictureRowMapping = New ListView.VirtualListViewGrid.PictureRowMapping(drawRow)
								' A new row's slot is stored in the cache at once so draws and the
								' worker can find it; the row is queued only when
								' OnTryRetrievePicture returns False or throws.
								If Not (Me.pictureCache.ContainsKey(mapping.TopRowIndex)) Then
									Dim picture As ListView.VirtualListViewGrid.CachedPicture = New ListView.VirtualListViewGrid.CachedPicture(Me.pictureList.Allocate())
									Try
										If Not Me.OnTryRetrievePicture(mapping.TopRowIndex, picture, visibleStartIndex, visibleEndIndex) Then
											pictureRowMappings.Add(mapping)
										End If
									Catch ex As Exception
										pictureRowMappings.Add(mapping)
									End Try
									Me.pictureCache.Add(mapping.TopRowIndex, picture)
								ElseIf (pendingTopRows.Contains(mapping.TopRowIndex)) Then
									pictureRowMappings.Add(mapping)
								End If
							Next
						End SyncLock
						Me.retrievePicturesList.AddRange(pictureRowMappings)
						' Scans past the range for up to lookAheadCount new picture top rows,
						' skipping rows of the picture just counted, and queues those
						' IsPictureCached reports missing with no draw row. The base
						' IsPictureCached returns True, so nothing is queued unless it is
						' overridden.
						Dim lookAheadRowIndex As Integer = (rowEndIndex + 1)
						If (Me.lookAheadCount > 0 AndAlso lookAheadRowIndex < Me.ItemCount) Then
							Dim lookAheadFound As Integer = 0
							While (lookAheadFound < Me.lookAheadCount AndAlso lookAheadRowIndex < Me.ItemCount)
								Dim lookAheadTopRowIndex As Integer = Me.GetPictureTopRowIndex(lookAheadRowIndex)
								If (lookAheadTopRowIndex <> -1 AndAlso lookAheadTopRowIndex <> lastPictureTopRowIndex) Then
									lastPictureTopRowIndex = lookAheadTopRowIndex
									lookAheadFound += 1
									If Not Me.IsPictureCached(lookAheadTopRowIndex) Then
										Me.retrievePicturesList.Add(New ListView.VirtualListViewGrid.PictureRowMapping(lookAheadTopRowIndex))
									End If
								End If
								lookAheadRowIndex += 1
							End While
						End If
					End SyncLock
				End If
			End Sub

			''' <summary>
			''' Starts a worker only while fewer than two are alive. During a column-width change it
			''' runs on this thread, still holding the queue lock, which is re-entrant for the same
			''' thread; otherwise it runs as a task.
			''' </summary>
			Protected Overrides Sub OnDrawGridEnding()
				If (Not Me.pictureCache Is Nothing) Then
					SyncLock Me.retrievePicturesList
						If Me.retrievePicturesAliveCount < 2 AndAlso Me.retrievePicturesList.Count > 0 Then
							If Me.parentListView.ColumnWidthChangeInProgress Then
								Me.RetrievePictures()
							Else
								System.Threading.Tasks.Task.Factory.StartNew(AddressOf Me.RetrievePictures)
							End If
						End If
					End SyncLock
				End If
			End Sub

			''' <summary>
			''' Takes the head of the queue under the lock until the queue is empty, then decrements
			''' the alive count and leaves. Any exception for one mapping is swallowed and the loop
			''' moves to the next.
			''' </summary>
			Private Sub RetrievePictures()
				SyncLock Me.retrievePicturesList
					Me.retrievePicturesAliveCount += 1
				End SyncLock
				Do While True
					Try
						Dim mapping As ListView.VirtualListViewGrid.PictureRowMapping
						Dim cachePicture As ListView.VirtualListViewGrid.CachedPicture
						Dim cacheAlreadyRetrieved As Boolean = False
						Dim changed As Boolean
						SyncLock Me.retrievePicturesList
							If Me.retrievePicturesList.Count = 0 Then
								Me.retrievePicturesAliveCount -= 1
								Exit Do
							End If
							mapping = Me.retrievePicturesList(0)
							Me.retrievePicturesList.RemoveAt(0)
							If mapping.DrawRowIndex <> -1 Then
								SyncLock Me.pictureCacheLock
									If Not Me.pictureCache.TryGetValue(mapping.TopRowIndex, cachePicture) Then
										' The row was evicted after being queued, so there is
										' nothing to fill.
										Continue Do
									End If
									' Another ready picture in the cache with the same PictureId
									' (ignoring case) is copied into this slot instead of
									' retrieving it again.
									If cachePicture.PictureId IsNot Nothing Then
										Dim otherPicture As ListView.VirtualListViewGrid.CachedPicture
										For Each otherPicture In Me.pictureCache.Values
											If otherPicture IsNot cachePicture AndAlso otherPicture.Ready AndAlso String.Compare(otherPicture.PictureId, cachePicture.PictureId, StringComparison.OrdinalIgnoreCase) = 0 Then
												cacheAlreadyRetrieved = True
												cachePicture.Image.SetImage(Sub(g As Graphics) otherPicture.Image.Render(g, New Point(0, 0)))
												Exit For
											End If
										Next
									End If
									If Not cacheAlreadyRetrieved Then
										Me.retrievingPictures.Add(cachePicture)
									End If
								End SyncLock
							End If
						End SyncLock
						' Look-ahead entries have no slot: OnRetrievePicture gets Nothing and
						' nothing is drawn.
						If mapping.DrawRowIndex = -1 Then
							Me.OnRetrievePicture(mapping.TopRowIndex, Nothing)
							Continue Do
						End If
						' Starts True so a picture copied from a duplicate is still repainted.
						changed = True
						If Not cacheAlreadyRetrieved Then
							Try
								changed = Me.OnRetrievePicture(mapping.TopRowIndex, cachePicture)
							Finally
								SyncLock Me.pictureCacheLock
									Me.retrievingPictures.Remove(cachePicture)
									' Evicted while in flight: the slot is released here, and
									' changed = False keeps the worker from drawing a released
									' slot.
									If Me.evictedRetrievingPictures.Remove(cachePicture) Then
										Me.pictureList.Release(cachePicture.Image)
										changed = False
									End If
								End SyncLock
							End Try
						End If
						If changed Then
							MusicBeeApplication.Invoke(Sub()
														   ' Repaints only if the picture still overlaps the
														   ' page and the control is not disposed; e.g.
														   ' ItemHeight 20, TopIndex 50, top row 45, image
														   ' height 120: 900 + 120 >= 1000, so it is drawn.
														   If mapping.TopRowIndex * Me.ItemHeight + cachePicture.Image.Height >= Me.TopIndex * Me.ItemHeight AndAlso mapping.TopRowIndex <= Me.TopIndex + Me.ItemsPerPageRoundedUp AndAlso Not MyBase.IsDisposed Then
															   Using graphics As System.Drawing.Graphics = MyBase.CreateGraphics()
																   Me.OnDrawPicture(graphics, cachePicture, mapping.DrawRowIndex, mapping.TopRowIndex, False)
															   End Using
														   End If
													   End Sub)
						End If
					Catch ex As Exception
					End Try
				Loop
			End Sub

			''' <summary>
			''' Draws the picture after the row only when column 0 or 1 is among the drawn columns
			''' and columnEndIndex is not -1; clipping limits it to this row's slice.
			''' </summary>
			Protected Overrides Sub OnDrawItem(ByVal g As Graphics, ByVal rowIndex As Integer, ByVal columnsBounds As Rectangle, ByVal columnStartIndex As Integer, ByVal columnEndIndex As Integer, ByVal fillBrush As SolidBrush, ByVal state As ControlElementState, ByVal rightPaddingBounds As Rectangle)
				MyBase.OnDrawItem(g, rowIndex, columnsBounds, columnStartIndex, columnEndIndex, fillBrush, state, rightPaddingBounds)
				If Not Me.doNotShowPicture AndAlso columnStartIndex < 2 AndAlso columnEndIndex <> -1 Then
					Me.OnDrawItemPicture(g, rowIndex, rowIndex, True)
				End If
			End Sub

			''' <summary>
			''' drawRowIndex gives the clip row and pictureRowIndex the picture; drawing happens
			''' under the cache lock, where every eviction runs, so the slot is not released
			''' mid-draw.
			''' </summary>
			Protected Sub OnDrawItemPicture(ByVal g As Graphics, ByVal drawRowIndex As Integer, ByVal pictureRowIndex As Integer, ByVal clip As Boolean)
				If (Me.pictureCache IsNot Nothing) Then
					Dim pictureTopRowIndex As Integer = Me.GetPictureTopRowIndex(pictureRowIndex)
					If (pictureTopRowIndex <> -1) Then
						SyncLock Me.pictureCacheLock
							Dim picture As ListView.VirtualListViewGrid.CachedPicture = Nothing
							If Me.pictureCache.TryGetValue(pictureTopRowIndex, picture) Then
								Me.OnDrawPicture(g, picture, drawRowIndex, pictureTopRowIndex, clip)
							End If
						End SyncLock
					End If
				End If
			End Sub

			''' <summary>
			''' Quick hook called under the cache lock when a slot is created; True means the slot
			''' is filled and no queued retrieval is needed. ReloadPictureCache passes -1 for both
			''' visible bounds.
			''' </summary>
			Protected Overridable Function OnTryRetrievePicture(ByVal pictureTopRowIndex As Integer, ByVal picture As ListView.VirtualListViewGrid.CachedPicture, ByVal visibleStartIndex As Integer, ByVal visibleEndIndex As Integer) As Boolean
				Return False
			End Function

			''' <summary>
			''' Consulted only by look-ahead; True means the row is not queued.
			''' </summary>
			Protected Overridable Function IsPictureCached(ByVal pictureTopRowIndex As Integer) As Boolean
				Return True
			End Function

			''' <summary>
			''' Lets a subclass veto drawing a given picture; the base allows all.
			''' </summary>
			Protected Overridable Function IsDrawPictureAllowed(ByVal pictureTopRowIndex As Integer) As Boolean
				Return True
			End Function

			''' <summary>
			''' Draws only once the slot's image is ready. With clip, the draw row's bounds are
			''' shifted to the picture's X and narrowed to the image width, so a picture spanning
			''' rows is painted one row at a time.
			''' </summary>
			Private Sub OnDrawPicture(ByVal g As Graphics, ByVal picture As ListView.VirtualListViewGrid.CachedPicture, ByVal drawRowIndex As Integer, ByVal pictureTopRowIndex As Integer, ByVal clip As Boolean)
				If Me.IsDrawPictureAllowed(pictureTopRowIndex) AndAlso picture.Image.Ready Then
					Dim point As Point = Me.PictureLocation(pictureTopRowIndex)
					If clip Then
						Dim rectangle As Rectangle = Me.ItemBounds(drawRowIndex)
						rectangle.X = point.X
						rectangle.Width = picture.Image.Width
						picture.DrawImage(g, point, rectangle)
					Else
						picture.DrawImage(g, point)
					End If
					Me.OnAfterDrawPicture(g, point, drawRowIndex)
				End If
			End Sub

			''' <summary>
			''' Called after each picture actually drawn, with the point it was drawn at.
			''' </summary>
			Protected Overridable Sub OnAfterDrawPicture(ByVal g As Graphics, ByVal pt As Point, ByVal drawRowIndex As Integer)
			End Sub

			''' <summary>
			''' The base gives each row its own picture; every caller treats -1 as no picture for
			''' that row.
			''' </summary>
			Protected Overridable Function GetPictureTopRowIndex(ByVal rowIndex As Integer) As Integer
				Return rowIndex
			End Function

			''' <summary>
			''' Empty when the row is not cached; requires caching to be enabled.
			''' </summary>
			Protected Function GetPictureArtworkBounds(ByVal pictureTopRowIndex As Integer) As Rectangle
				Dim artworkBounds As Rectangle
				SyncLock Me.pictureCacheLock
					Dim picture As ListView.VirtualListViewGrid.CachedPicture = Nothing
					artworkBounds = (If(Not Me.pictureCache.TryGetValue(pictureTopRowIndex, picture), Rectangle.Empty, picture.ArtworkBounds))
				End SyncLock
				Return artworkBounds
			End Function

			''' <summary>
			''' Full retrieval, called by the worker outside the locks or by ReloadPictureCache
			''' under the cache lock; returns whether the slot changed and should be repainted.
			''' picture is Nothing for look-ahead entries.
			''' </summary>
			Protected Overridable Function OnRetrievePicture(ByVal pictureTopRowIndex As Integer, ByVal picture As ListView.VirtualListViewGrid.CachedPicture) As Boolean
				Return True
			End Function

			''' <summary>
			''' Renders image at the origin into the row's cached slot; nothing happens when the row
			''' is not cached, and no repaint is requested.
			''' </summary>
			Protected Sub UpdateCachedPicture(ByVal pictureTopRowIndex As Integer, ByVal image As Win32.GdiBitmap)
				Dim cachePicture As ListView.VirtualListViewGrid.CachedPicture = Nothing
				SyncLock Me.pictureCacheLock
					If Me.pictureCache.TryGetValue(pictureTopRowIndex, cachePicture) Then
						cachePicture.Image.SetImage(Sub(g As Graphics) image.Render(g, New Point(0, 0)))
					End If
				End SyncLock
			End Sub

			''' <summary>
			''' DrawRowIndex -1 marks a look-ahead entry that has no cache slot.
			''' </summary>
			Private Structure PictureRowMapping
				Public ReadOnly TopRowIndex As Int32
				Public ReadOnly DrawRowIndex As Int32

				Public Sub New(topRow As Integer)
					DrawRowIndex = -1
					Me.TopRowIndex = topRow
				End Sub

				Public Sub New(item As KeyValuePair(Of Integer, Integer))
					TopRowIndex = item.Key
					DrawRowIndex = item.Value
				End Sub

			End Structure

			''' <summary>
			''' DrawingBounds starts as the whole bitmap; both DrawImage overloads render only that
			''' part, offset from the given point.
			''' </summary>
			Public Class CachedPicture
				Public ReadOnly Image As Win32.SynchronisedGdiBitmap
				Public PictureId As String
				Public DrawingBounds As Rectangle
				Public ArtworkBounds As Rectangle
				Public Ready As Boolean

				Public Sub New(bitmap As Win32.SynchronisedGdiBitmap)
					Ready = False
					Me.Image = bitmap
					DrawingBounds = New Rectangle(0, 0, bitmap.Width, bitmap.Height)
				End Sub

				Public Sub DrawImage(ByVal g As Graphics, ByVal pt As Point)
					Image.Render(g, New Rectangle(pt.X + DrawingBounds.X, pt.Y + DrawingBounds.Y, DrawingBounds.Width, DrawingBounds.Height), DrawingBounds.Location)
				End Sub

				Public Sub DrawImage(ByVal g As Graphics, ByVal pt As Point, ByVal clipRect As Rectangle)
					' Only the part inside clipRect is drawn, from the matching part of the image.
					Dim destination As New Rectangle(pt.X + DrawingBounds.X, pt.Y + DrawingBounds.Y, DrawingBounds.Width, DrawingBounds.Height)
					' E.g. pt (10,100), DrawingBounds (0,0,60,60), clipRect (10,120,60,20):
					' destination (10,100,60,60), visible (10,120,60,20), source point (0,20).
					Dim visible As Rectangle = Rectangle.Intersect(destination, clipRect)
					If Not visible.IsEmpty Then Image.Render(g, visible, New Point(DrawingBounds.X + visible.X - destination.X, DrawingBounds.Y + visible.Y - destination.Y))
				End Sub

			End Class

		End Class

		''' <summary>
		''' A handle holding only an index; every property reads the parent's grid when used, so it
		''' refers to whatever row is at Index then.
		''' </summary>
		Public Structure ListViewItem
			Public ReadOnly Index As Integer
			Private parent As ListView

			Public Sub New(parent As ListView, itemIndex As Integer)
				Me.Index = itemIndex
				Me.parent = parent
			End Sub

			Public ReadOnly Property Bounds As Rectangle
				Get
					Return parent.grid.ItemBounds(Index)
				End Get
			End Property

			Public Property Checked As Boolean
				Get
					Return parent.grid.ItemChecked(Index)
				End Get
				Set(value As Boolean)
					parent.grid.ItemChecked(Index) = value
				End Set
			End Property

			''' <summary>
			''' Builds a new ListViewSubItem handle on each access.
			''' </summary>
			Default Public ReadOnly Property SubItems(columnIndex As Integer) As ListViewSubItem
				Get
					Return New ListViewSubItem(parent, Me.Index, columnIndex)
				End Get
			End Property

			Public Property Tag As Object
				Get
					Return parent.grid.Tag(Index)
				End Get
				Set(value As Object)
					parent.grid.Tag(Index) = value
				End Set
			End Property

			''' <summary>
			''' Copies values, tag and checked state at this moment.
			''' </summary>
			Public Function ToItemData() As ListViewItemData
				Return New ListViewItemData(parent.grid.Values(Index), parent.grid.Tag(Index), parent.grid.ItemChecked(Index))
			End Function

		End Structure

		''' <summary>
		''' Handle for one cell; Text and Bounds read and write through the parent's grid each time.
		''' </summary>
		Public Class ListViewSubItem
			Private ReadOnly itemIndex As Integer
			Private ReadOnly columnIndex As Integer
			Private parent As ListView

			Public Sub New(parent As ListView, itemIndex As Integer, columnIndex As Integer)
				Me.itemIndex = itemIndex
				Me.columnIndex = columnIndex
				Me.parent = parent
			End Sub

			Public ReadOnly Property Bounds As Rectangle
				Get
					Return parent.grid.SubItemBounds(itemIndex, columnIndex)
				End Get
			End Property

			Public Property Text As String
				Get
					Return parent.grid.SubItemText(itemIndex, columnIndex)
				End Get
				Set(value As String)
					parent.grid.SetSubItemText(itemIndex, columnIndex, value)
				End Set
			End Property

		End Class

		Partial Public Class SelectedIndexCollection
			Implements IEnumerable(Of Integer)

			Private ReadOnly parent As ListView
			''' <summary>
			''' Lowest index added since the last Clear; Int32.MaxValue means none.
			''' </summary>
			Private firstIndex As Integer = Int32.MaxValue
			Private ReadOnly selectedIndices As New HashSet(Of Integer)

			Public Sub New(parent As ListView)
				Me.parent = parent
			End Sub

			''' <summary>
			''' While the grid's all-selected flag is set, the set is ignored and every item counts.
			''' </summary>
			Public ReadOnly Property Count As Integer
				Get
					SyncLock selectedIndices
						Return If(parent.grid.AllItemsSelected, parent.ItemCount, selectedIndices.Count)
					End SyncLock
				End Get
			End Property

			''' <summary>
			''' Returns -1 when nothing is selected, or when all are selected but the list is empty.
			''' </summary>
			Public ReadOnly Property First As Integer
				Get
					SyncLock selectedIndices
						If parent.grid.AllItemsSelected Then
							Return If(parent.ItemCount = 0, -1, 0)
						Else
							Return If(firstIndex = Int32.MaxValue, -1, firstIndex)
						End If
					End SyncLock
				End Get
			End Property

			''' <summary>
			''' Under all-selected, any index in 0..ItemCount-1 is reported as selected.
			''' </summary>
			Default Public ReadOnly Property Contains(index As Integer) As Boolean
				Get
					SyncLock selectedIndices
						If parent.grid.AllItemsSelected Then
							Return index >= 0 AndAlso index < parent.ItemCount
						Else
							Return selectedIndices.Contains(index)
						End If
					End SyncLock
				End Get
			End Property

			''' <summary>
			''' Result is ascending: 0..ItemCount-1 when all are selected, otherwise the set copied
			''' and sorted; a single element needs no sort.
			''' </summary>
			Public Function ToArray() As Integer()
				SyncLock selectedIndices
					If parent.grid.AllItemsSelected Then
						Dim result() As Integer = New Integer((parent.ItemCount) - 1) {}
						For index As Integer = 0 To result.Length - 1
							result(index) = index
						Next index
						Return result
					ElseIf selectedIndices.Count = 0 Then
						Return New Integer() {}
					ElseIf selectedIndices.Count = 1 Then
						Dim result() As Integer = New Integer(0) {}
						selectedIndices.CopyTo(result)
						Return result
					Else
						Dim result() As Integer = New Integer((selectedIndices.Count) - 1) {}
						selectedIndices.CopyTo(result)
						System.Array.Sort(result)
						Return result
					End If
				End SyncLock
			End Function

			''' <summary>
			''' Also resets the grid's all-selected flag, anchor and last-selected index.
			''' </summary>
			Public Sub Clear()
				SyncLock selectedIndices
					firstIndex = Int32.MaxValue
					parent.grid.AllItemsSelected = False
					parent.grid.AnchorSelectedIndex = -1
					parent.grid.LastSelectedIndex = -1
					selectedIndices.Clear()
				End SyncLock
			End Sub

			''' <summary>
			''' Out-of-range indices are ignored. The anchor is set only if none exists, and the
			''' last-selected index moves even when index was already selected; True only when index
			''' is newly added.
			''' </summary>
			Public Function Add(ByVal index As Integer) As Boolean
				SyncLock selectedIndices
					If index >= 0 AndAlso index < parent.ItemCount Then
						If index < firstIndex Then
							firstIndex = index
						End If
						If parent.grid.AnchorSelectedIndex = -1 Then
							parent.grid.AnchorSelectedIndex = index
						End If
						parent.grid.LastSelectedIndex = index
						If selectedIndices.Add(index) Then
							Return True
						End If
					End If
					Return False
				End SyncLock
			End Function

			''' <summary>
			''' Only indices(0), if in range, updates firstIndex, the anchor and the last-selected
			''' index; every in-range index is added, and True means at least one was new.
			''' </summary>
			Public Function AddRange(indices As IList(Of Integer)) As Boolean
				SyncLock selectedIndices
					Dim changed As Boolean = False
					For position As Integer = 0 To indices.Count - 1
						Dim itemIndex As Integer = indices(position)
						If itemIndex >= 0 AndAlso itemIndex < parent.ItemCount Then
							If position = 0 Then
								If itemIndex < firstIndex Then
									firstIndex = itemIndex
								End If
								If parent.grid.AnchorSelectedIndex = -1 Then
									parent.grid.AnchorSelectedIndex = itemIndex
								End If
								parent.grid.LastSelectedIndex = itemIndex
							End If
							If selectedIndices.Add(itemIndex) Then
								changed = True
							End If
						End If
					Next position
					Return changed
				End SyncLock
			End Function
		End Class

	End Class

End Namespace
