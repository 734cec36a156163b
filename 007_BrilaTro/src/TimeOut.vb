''' <summary>
''' Starts a Windows Forms timer whose interval is the given span in whole milliseconds. Each tick
''' sets HasTimedOut and raises TimedOut. The tick handler does not stop the timer, so TimedOut
''' fires again every interval until Dispose stops and releases the timer. The ticks arrive through
''' the message loop, and a span under one millisecond makes the Interval setter throw.
''' </summary>
Friend Class TimeOut
	Implements IDisposable

	Private m_dEnd As Date
	Private m_dStart As Date
	Private m_bTimedOut As Boolean
	Private WithEvents m_oTimer As Windows.Forms.Timer
	Public Event TimedOut()

	Public Sub New(ByVal oTimeSpan As System.TimeSpan)

		If IsNothing(oTimeSpan) Then
			Throw New BrilaTroException("Time Span is nothing")
		Else
			m_dStart = Now
			m_dEnd = DateAdd(DateInterval.Second, oTimeSpan.TotalSeconds, m_dStart)

			m_oTimer = New Windows.Forms.Timer
			m_oTimer.Enabled = True

			m_oTimer.Interval = CInt(oTimeSpan.TotalMilliseconds)
			m_oTimer.Start()
		End If


	End Sub

	Friend ReadOnly Property HasTimedOut() As Boolean
		Get
			Return m_bTimedOut
		End Get

	End Property

	Private Sub m_oTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_oTimer.Tick
		m_bTimedOut = True
		RaiseEvent TimedOut()
	End Sub

	Private disposedValue As Boolean

	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		If Not disposedValue Then
			If disposing Then

				'Dispose managed objects.
				If Not IsNothing(m_oTimer) Then
					With m_oTimer
						.Stop()
						.Enabled = False
					End With
					m_oTimer.Dispose()
					m_oTimer = Nothing
				End If

			End If

		End If

		disposedValue = True

	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Dispose(True)
		GC.SuppressFinalize(Me)

	End Sub

End Class
