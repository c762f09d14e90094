' Draws a block-style spectrum analyser into an off-screen bitmap and copies it onto a region of a
' parent control. A threading timer that ticks every 75 ms calls DrawSpectrum, which uses
' ProcessFftData to read Player spectrum data and bin it into one column per block width.
' DrawSpectrum then renders the background, the bars and the peak heads into drawingBuffer and
' paints them through OnPaint. The Bounds setter sizes the buffer and the column arrays, and the
' timer and Visible paths skip drawing until SetFillBackground or SetBackgroundImage has created
' backgroundImage. fftResourceLock guards the state shared by the timer thread and the UI thread.
' Visible, Suspend and Resume stop or restart the timer, and a play-state change to Playing
' restarts it.
Imports MusicBee.Media
Imports MusicBee.Win32
Imports System.Threading
Imports System.Drawing.Drawing2D

Friend Class SpectrumVisualiserRenderer
	Private ReadOnly parentPanel As Control
	Private isDisposing As Boolean = False
	Private isSuspended As Boolean = False
	''' <summary>
	''' Full reads GetSpectrumData over the lower two thirds of the bins, and any other value reads
	''' GetCenteredSpectrumData over the middle bins.
	''' </summary>
	Public SpectrumType As SpectrumVisualiserType = SpectrumVisualiserType.Centered
	Public Margin As Padding = New Padding(0)
	Public Gap As Integer = 0
	Public BackgroundColors As ColorElement
	''' <summary>
	''' An empty colour means no contrast brush; otherwise it is painted behind each bar body and
	''' each peak head.
	''' </summary>
	Public ContrastColor As Color = Color.Empty
	Public BarColor1 As Color
	Public BarColor2 As Color
	Public PeakColor As Color
	''' <summary>
	''' When empty, the fill colour used while stopped is a mix of BarColor1 and BarColor2 with
	''' factor 0.92 on a dark background or 0.96 on a light one.
	''' </summary>
	Public FillColor As Color = Color.Empty
	''' <summary>
	''' When False and play has not started, DrawSpectrum leaves only the background in the buffer.
	''' </summary>
	Public ShowBarWhenStopped As Boolean = True

	Public Sub New(ByVal parentPanel As Control)
		Me.parentPanel = parentPanel
		' The bar gradient runs from BarColor1 at each bar's top to BarColor2 at its bottom, so
		' with alphas 5 and 170 bars fade in towards the base.
		Me.BarColor1 = Color.FromArgb(5, parentPanel.ForeColor)
		Me.BarColor2 = Color.FromArgb(170, parentPanel.ForeColor)
		Me.PeakColor = Color.FromArgb(118, parentPanel.ForeColor)

		' Handler on a shared event, removed in Dispose so the renderer is not kept alive by it.
		AddHandler PlayManager.PlayStateChanged, AddressOf Me.PlayManager_PlayStateChanged
	End Sub

	Public Sub Dispose()
		' Set first so a timer tick or play-state event arriving during teardown does not start
		' another draw.
		Me.isDisposing = True
		Me.captureFftTimer.Dispose()

		RemoveHandler PlayManager.PlayStateChanged, AddressOf Me.PlayManager_PlayStateChanged
		If Me.backgroundImage IsNot Nothing Then Me.backgroundImage.Dispose()
		If Me.drawingBuffer IsNot Nothing Then Me.drawingBuffer.Dispose()
	End Sub

	Private visibleValue As Boolean = True
	Public Property Visible() As Boolean
		Get
			Return visibleValue
		End Get
		Set(ByVal value As Boolean)
			' Hiding stops the timer. Showing redraws once from the current data if a background
			' exists, and OnPaint restarts the timer later.
			If value <> visibleValue Then
				visibleValue = value
				If value = False Then
					captureFftTimer.Change(-1, -1)
					Me.captureFftTimerEnabled = False
				Else
					If backgroundImage IsNot Nothing Then
						DrawSpectrum(False)
						parentPanel.Invalidate(Bounds)
					End If
				End If
			End If
		End Set
	End Property

	Private visibleBounds As Rectangle
	Private containerBounds As Rectangle
	Private graphBounds As Rectangle
	Public Property Bounds() As Rectangle
		Get
			Return visibleBounds
		End Get
		Set(ByVal value As Rectangle)
			If value <> visibleBounds Then
				' Zero or negative sizes become 1x1 so the bitmaps below get valid dimensions.
				If value.Width <= 0 OrElse value.Height <= 0 Then value.Size = New Size(1, 1)

				SyncLock fftResourceLock
					visibleBounds = value

					containerBounds = New Rectangle(visibleBounds.X + Margin.Left, visibleBounds.Y + Margin.Top, visibleBounds.Width - Margin.Horizontal, visibleBounds.Height - Margin.Vertical)

					' The graph height is rounded down to a multiple of blockVerticalSpan and its
					' width to a multiple of blockHortizontalSpan, so whole blocks fit. For
					' example, height 51 with span 2 gives 50.
					Dim graphHeight As Integer = (containerBounds.Height \ Me.blockVerticalSpan) * Me.blockVerticalSpan
					' The graph is anchored to the container's bottom, so rows left over from
					' rounding sit above it.
					graphBounds = New Rectangle(containerBounds.Left, containerBounds.Bottom - graphHeight, (containerBounds.Width \ Me.blockHortizontalSpan) * Me.blockHortizontalSpan, graphHeight)

					'set up the image used for double buffering
					If Me.drawingBuffer Is Nothing OrElse visibleBounds.Width > Me.drawingBuffer.Width OrElse visibleBounds.Height > Me.drawingBuffer.Height Then
						' The buffer only grows. A smaller size reuses the larger bitmap, and
						' OnPaint copies only its top-left visible-sized part.
						If Me.drawingBuffer IsNot Nothing Then Me.drawingBuffer.Dispose()
						Me.drawingBuffer = New Bitmap(visibleBounds.Width, visibleBounds.Height, Imaging.PixelFormat.Format32bppPArgb)
					End If
					' A solid-colour background is rebuilt at the new size. SetFillBackground
					' takes fftResourceLock again, which Monitor allows on the same thread. An
					' image background is kept until SetBackgroundImage is called again.
					If backgroundImage IsNot Nothing AndAlso backgroundIsSolidColor Then
						backgroundImage.Dispose()
						backgroundImage = New SynchronisedBitmap(visibleBounds.Width, visibleBounds.Height)
						SetFillBackground()
					End If

					' One column per horizontal block span. With span 6 (block 5 plus gap 1), a
					' graph width of 120 gives (121 \ 6) = 20 columns. Reallocating the arrays
					' resets all peaks to zero.
					Me.peakScaledFftData = New Double(((graphBounds.Width + 1) \ Me.blockHortizontalSpan) - 1) {}
					Me.scaledFftData = New Double(Me.peakScaledFftData.Length - 1) {}
				End SyncLock
				If Me.Visible AndAlso backgroundImage IsNot Nothing Then DrawSpectrum(False)
			End If
		End Set
	End Property

	Public Sub Suspend()
		isSuspended = True

		' Passing -1 for both due time and period is Timeout.Infinite, which halts the timer.
		captureFftTimer.Change(-1, -1)
		Me.captureFftTimerEnabled = False
	End Sub

	Public Sub [Resume]()
		' The timer restarts with an immediate first tick only when it would have something to
		' show.
		If Me.Visible AndAlso Player.PlayHasStarted Then
			Me.captureFftTimerEnabled = True
			captureFftTimer.Change(0, fftCaptureTickPeriod)
		End If

		isSuspended = False
	End Sub

	Public Sub SetFillBackground()
		SyncLock fftResourceLock
			If backgroundImage Is Nothing Then backgroundImage = New SynchronisedBitmap(visibleBounds.Width, visibleBounds.Height)
			backgroundImage.SetImage(
					Sub(g As Drawing.Graphics)
						Me.BackgroundColors.FillRectangle(g, New Rectangle(0, 0, visibleBounds.Width, visibleBounds.Height))
					End Sub)
			' Marks the background as regenerable, so the Bounds setter refills it at each new
			' size.
			backgroundIsSolidColor = True
		End SyncLock
		If Me.Visible Then DrawSpectrum(False)
	End Sub

	Public Sub SetBackgroundImage(ByVal sourceImage As SynchronisedGdiBitmap, ByVal sourceLocation As Point)
		SyncLock fftResourceLock
			If backgroundImage Is Nothing Then backgroundImage = New SynchronisedBitmap(visibleBounds.Width, visibleBounds.Height)
			backgroundImage.SetImage(Sub(g As Drawing.Graphics)
										 ' sourceLocation selects which part of the source image
										 ' lands at the renderer's top-left.
										 sourceImage.Render(g, New Rectangle(0, 0, visibleBounds.Width, visibleBounds.Height), sourceLocation)
									 End Sub)
			backgroundIsSolidColor = False
		End SyncLock
		If Me.Visible AndAlso sourceImage IsNot Nothing Then DrawSpectrum(False)
	End Sub

	' FFT data processing
	Private Sub PlayManager_PlayStateChanged(ByVal oldState As PlayState, ByVal newState As PlayState)
		' Only the change into Playing starts the timer here. Other states do not stop it, so
		' paused decay and cleared bars keep being drawn.
		If Me.Visible AndAlso Not isDisposing Then
			If newState = PlayState.Playing Then
				Me.captureFftTimerEnabled = True
				captureFftTimer.Change(0, fftCaptureTickPeriod)
			End If
		End If
	End Sub

	Public Sub OnPaint(ByVal g As Graphics)
		If Me.Visible AndAlso Not isSuspended Then
			SyncLock Me.fftResourceLock
				' The copy is locked so the timer thread cannot write the buffer while it is being
				' read.
				g.DrawImage(Me.drawingBuffer, visibleBounds.X, visibleBounds.Y, New Rectangle(0, 0, visibleBounds.Width, visibleBounds.Height), GraphicsUnit.Pixel)
			End SyncLock
			' A repaint restarts the timer after it was stopped, for example by hiding, once play
			' has started.
			If Player.PlayHasStarted AndAlso Not Me.captureFftTimerEnabled Then
				Me.captureFftTimerEnabled = True
				Me.captureFftTimer.Change(0, fftCaptureTickPeriod)
			End If
		End If
	End Sub

	Private ReadOnly fftResourceLock As New Object
	Private backgroundImage As Win32.SynchronisedBitmap
	Private backgroundIsSolidColor As Boolean
	Private drawingBuffer As Bitmap

	Private Sub DrawSpectrum(ByVal [show] As Boolean)
		Try
			'don't let the fft dataprocessing start before the previous one is complete
			If Interlocked.Increment(Me.fftInstanceCount) > 1 Then Exit Sub
			SyncLock Me.fftResourceLock
				' Read once so that the whole frame uses one play state.
				Dim playHasStarted As Boolean = Player.PlayHasStarted
				ProcessFftData(Me.fftData, Me.scaledFftData, Me.peakScaledFftData)
				Dim showPeaks As Boolean = False
				' When paused and every column has decayed to 3.5 or less, showPeaks becomes True,
				' and that suppresses the peak heads below.
				If Player.PlayState = PlayState.Paused Then
					showPeaks = True
					For i As Integer = 0 To Me.scaledFftData.Length - 1
						If Me.scaledFftData(i) > 3.5 Then
							showPeaks = False
							Exit For
						End If
					Next
				End If

				Using g As Graphics = Graphics.FromImage(drawingBuffer)
					g.PixelOffsetMode = PixelOffsetMode.None
					g.SmoothingMode = SmoothingMode.None
					' Background goes first. The early exit on the next line leaves just the
					' background, and the Using, lock and Finally still unwind.
					backgroundImage.Render(g, New Point(0, 0))
					If Not playHasStarted AndAlso Not Me.ShowBarWhenStopped Then Exit Sub

					Dim prevYPos As Integer = Integer.MinValue
					' Buffer-relative x that centres the graph in the container, plus one pixel.
					' For example, a container width of 125 and a graph width of 120 give an
					' offset of 5 \ 2 + 1 = 3 past the margin.
					Dim xPos As Integer = containerBounds.X - Me.visibleBounds.X + (containerBounds.Width - graphBounds.Width) \ 2 + 1
					Dim yPos As Integer
					' Gap is taken off the top of the graph, shortening the bars' range.
					Dim yOffset As Integer = graphBounds.Top - Me.visibleBounds.Top + Me.Gap
					Dim maxHeight As Integer = graphBounds.Height - Me.Gap

					Dim contrastBrush As Brush = If(Me.ContrastColor.IsEmpty, Nothing, New SolidBrush(Me.ContrastColor))
					Dim fillBrush As SolidBrush = If(playHasStarted, Nothing, New SolidBrush(If(Me.FillColor.IsEmpty, ColorElement.GetMidColor(Me.BarColor1, Me.BarColor2, If(ColorElement.IsColorDark(Me.BackgroundColors.BackColor), 0.92, 0.96)), Me.FillColor)))
					Dim bodyBrush As Brush = Nothing
					Dim peakBrush As New SolidBrush(Me.BarColor2)
					Dim peakHeadBrush As New SolidBrush(Me.PeakColor)
					Try
						For i As Integer = 0 To Me.scaledFftData.Length - 1
							If Not playHasStarted Then
								yPos = maxHeight
							Else
								' Column values are percentages of maxHeight, floored to whole
								' vertical spans. With maxHeight 50, value 47 and span 2,
								' CInt(23.5) is 24 (rounded to even), giving yPos 26.
								yPos = maxHeight - (CInt(Me.scaledFftData(i) * maxHeight / 100) \ Me.blockVerticalSpan) * Me.blockVerticalSpan
								If yPos < 0 Then
									yPos = 0
								ElseIf yPos > maxHeight Then
									yPos = maxHeight
								End If
							End If
							yPos += yOffset

							If contrastBrush IsNot Nothing Then g.FillRectangle(contrastBrush, New Rectangle(xPos, yPos, Me.blockSize.Width, maxHeight - (yPos - yOffset)))

							' The gradient is rebuilt only when the bar top changes, so
							' neighbouring bars of equal height reuse one brush; each brush spans
							' its own bar's height.
							If yPos <> prevYPos Then
								prevYPos = yPos
								If bodyBrush IsNot Nothing Then bodyBrush.Dispose()
								bodyBrush = New LinearGradientBrush(New Rectangle(xPos, yPos - 1, 1, maxHeight - (yPos - yOffset) + 1), Me.BarColor1, Me.BarColor2, LinearGradientMode.Vertical)
							End If

							Dim rect As New Rectangle(xPos, yOffset, Me.blockSize.Width, Me.blockSize.Height)
							'Fill inactive area
							If Not playHasStarted Then
								While rect.Y < yPos
									g.FillRectangle(fillBrush, rect)
									rect.Y += Me.blockVerticalSpan
								End While
							End If
							'fill spectrum body
							rect.Y = yPos
							' The body stops one span above the bottom; that last row is drawn in
							' BarColor2 below, so a playing column shows at least one block.
							While rect.Y < yOffset + maxHeight - Me.blockVerticalSpan
								g.FillRectangle(bodyBrush, rect)
								rect.Y += Me.blockVerticalSpan
							End While
							'fill spectrum head
							If playHasStarted Then
								rect.Y = yOffset + maxHeight - Me.blockVerticalSpan
								g.FillRectangle(peakBrush, rect)
							End If

							If playHasStarted AndAlso Not showPeaks Then
								' Peak height in whole spans. A peak is drawn as a separate
								' PeakColor block only when it is above one span.
								Dim peakYPos As Integer = (CInt(Me.peakScaledFftData(i) * maxHeight / 100) \ Me.blockVerticalSpan) * Me.blockVerticalSpan
								If peakYPos > Me.blockVerticalSpan Then
									yPos = maxHeight - peakYPos
									If yPos < 0 Then
										yPos = 0
									ElseIf yPos > maxHeight Then
										yPos = maxHeight
									End If
									yPos += yOffset

									If contrastBrush IsNot Nothing Then g.FillRectangle(contrastBrush, New Rectangle(xPos, yPos, Me.blockSize.Width, Me.blockSize.Height))
									g.FillRectangle(peakHeadBrush, New Rectangle(xPos, yPos, Me.blockSize.Width, Me.blockSize.Height))
								End If
							End If

							xPos += Me.blockHortizontalSpan
						Next
					Finally
						If bodyBrush IsNot Nothing Then bodyBrush.Dispose()
						If fillBrush IsNot Nothing Then fillBrush.Dispose()
						If contrastBrush IsNot Nothing Then contrastBrush.Dispose()
						peakBrush.Dispose()
						peakHeadBrush.Dispose()
					End Try
				End Using
			End SyncLock

			' Only timer-driven draws paint at once through CreateGraphics, and only when the
			' control has a handle and the application is displayed.
			If [show] AndAlso Not isDisposing AndAlso Not isSuspended AndAlso parentPanel.IsHandleCreated AndAlso MusicBeeApplication.State = ApplicationState.Displayed Then
				Using g As Graphics = parentPanel.CreateGraphics()
					OnPaint(g)
				End Using
			End If
		Catch ex As Exception
		Finally
			Interlocked.Decrement(Me.fftInstanceCount)
		End Try
	End Sub

	Private fftInstanceCount As Integer = 0
	''' <summary>
	''' 4096 samples reused across frames. Paused decay scales whatever the previous frame left
	''' here.
	''' </summary>
	Private fftData(4095) As Single
	Private peakScaledFftData() As Double
	Private scaledFftData() As Double
	''' <summary>
	''' Created without a schedule, so it stays idle until a Change call starts it.
	''' </summary>
	Private ReadOnly captureFftTimer As New Threading.Timer(AddressOf Me.captureFftTimer_Tick)
	Private captureFftTimerEnabled As Boolean
	Private Const fftCaptureTickPeriod As Integer = 75

	''' <summary>
	''' Field initialisers run in order before the constructor body, so the spans exist before
	''' Bounds first uses them.
	''' </summary>
	Private ReadOnly blockSize As Size = Display.GetDpiScaledSize(New System.Drawing.Size(5, 1))
	Private ReadOnly blockVerticalGap As Integer = Display.DpiScaledPx(1)
	Private ReadOnly blockVerticalSpan As Integer = Me.blockSize.Height + Me.blockVerticalGap
	Private ReadOnly blockHorizontalGap As Integer = Display.DpiScaledPx(1)
	Private ReadOnly blockHortizontalSpan As Integer = Me.blockSize.Width + Me.blockHorizontalGap

	Private Sub captureFftTimer_Tick(ByVal state As Object)
		If Not isDisposing AndAlso Me.Visible AndAlso Not isSuspended AndAlso Me.backgroundImage IsNot Nothing Then DrawSpectrum(True)
	End Sub

	Private Sub ProcessFftData(ByVal fftData As Single(), ByVal scaledFftData As Double(), ByVal peakScaledFftData As Double())
		Try
			' While paused each tick scales samples by 0.6: 0.5 becomes 0.3, then 0.18. Any state
			' other than Playing or Paused clears them.
			Select Case Player.PlayState
				Case PlayState.Playing
					Select Case Me.SpectrumType
						Case SpectrumVisualiserType.Full
							Player.GetSpectrumData(fftData)

						Case Else
							Player.GetCenteredSpectrumData(fftData)
					End Select

				Case PlayState.Paused
					'gradually diminish the previous data
					For i As Integer = 0 To fftData.Length - 1
						fftData(i) = fftData(i) * 0.6!
					Next

				Case Else
					'clear graph
					Array.Clear(fftData, 0, fftData.Length)
			End Select

			Dim columnsLeft As Integer = scaledFftData.Length
			Dim startIndex As Integer
			Dim endIndex As Integer
			Dim delta As Double
			Dim bottomThirdIndex As Integer
			Select Case Me.SpectrumType
				Case SpectrumVisualiserType.Centered
					' Centered uses the middle bins: startIndex 4096 \ 7 = 585 and endIndex 2926
					' cover bins 585 to 3510, split evenly. For 20 columns that is about 146 bins
					' each.
					startIndex = fftData.Length \ 7
					endIndex = fftData.Length - startIndex * 2
					delta = CDbl(endIndex) / CDbl(columnsLeft)
				Case Else
					startIndex = 0
					' Full uses bins 0 to 2729 (4096 * 2 \ 3). Dividing delta by 3.5 gives low
					' columns fewer bins: for 20 columns, 2730 / 20 / 3.5 = 39 bins.
					endIndex = fftData.Length * 2 \ 3
					bottomThirdIndex = endIndex * 2 \ 3
					delta = CDbl(endIndex) / CDbl(columnsLeft) / 3.5
			End Select

			Dim scaledFftIndex As Integer = 0
			Dim binsInColumn As Integer = 0
			Dim previousColumnValue As Double = 0.0
			Dim columnValue As Double = 0.0
			For i As Integer = 0 To endIndex - 1
				' Square root times 450, with each column taking its loudest bin capped at 99.99.
				' For example, a sample of 0.01 gives 0.1 * 450 = 45.
				Dim binValue As Double = Math.Sqrt(fftData(startIndex + i)) * 4.5 * 100.0
				If binValue > columnValue Then
					columnValue = binValue
					If columnValue > 99.99 Then columnValue = 99.99
				End If
				binsInColumn = binsInColumn + 1
				If binsInColumn >= delta Then
					' Averaging with the previous column smooths neighbouring bars.
					columnValue = (columnValue + previousColumnValue) / 2.0
					If peakScaledFftData IsNot Nothing Then
						' scaledFftData still holds last frame's value here. A rising column sets
						' the peak to its new value; a falling one sets the peak to 1.2 times last
						' frame's bar.
						If columnValue >= scaledFftData(scaledFftIndex) Then
							peakScaledFftData(scaledFftIndex) = columnValue
						Else
							peakScaledFftData(scaledFftIndex) = scaledFftData(scaledFftIndex) * 1.2
						End If
					End If
					previousColumnValue = columnValue
					scaledFftData(scaledFftIndex) = columnValue
					columnsLeft -= 1
					If columnsLeft = 0 Then
						delta = 1.0
					ElseIf Me.SpectrumType = SpectrumVisualiserType.Centered Then
						' Delta is recomputed from the remaining bins and columns so rounding is
						' spread. Full keeps the 3.5 compression until i passes bottomThirdIndex
						' (1820), then splits evenly.
						delta = (endIndex - i) / CDbl(columnsLeft)
					ElseIf i > bottomThirdIndex Then
						delta = (endIndex - i) / CDbl(columnsLeft)
					Else
						delta = (endIndex - i) / 3.5 / columnsLeft
					End If
					scaledFftIndex = scaledFftIndex + 1
					' Leaves once every column is filled, even if bins remain.
					If scaledFftIndex >= scaledFftData.Length Then Exit For
					binsInColumn = 0
					columnValue = 0.0
				End If
			Next
			' If the bins run out first, only the next column is set, to 66% of the previous one;
			' later columns keep their old values.
			If scaledFftIndex < scaledFftData.Length Then
				scaledFftData(scaledFftIndex) = scaledFftData(scaledFftIndex - 1) * 0.66
				If peakScaledFftData IsNot Nothing Then peakScaledFftData(scaledFftIndex) = peakScaledFftData(scaledFftIndex - 1) * 0.66
			End If
		Catch
		End Try
	End Sub
End Class
