''' <summary>
''' Raises Tick periodically from a Windows multimedia timer. Setting Enabled, Interval or
''' Resolution stores the value and calls Reset, which kills any running event. When the timer is
''' enabled, not in design mode and Interval is positive, Reset then begins a timer period at
''' Resolution and starts a periodic timeSetEvent event. The native callback runs TimerProc, which
''' raises Tick on the multimedia timer's own thread, not the UI thread.
''' </summary>
Public Class PrecisionTimer
	Inherits System.ComponentModel.Component

#Region "Win32 APIs"

	Private Declare Function timeGetTime Lib "winmm.dll" () As Int32
	Private Declare Function timeBeginPeriod Lib "winmm.dll" (ByVal uperiod As Int32) As Int32
	Private Declare Function timeEndPeriod Lib "winmm.dll" (ByVal uperiod As Int32) As Int32
	Private Declare Function timeSetEvent Lib "winmm.dll" (ByVal uDelay As Int32, ByVal uResolution As Int32, ByVal lpFunction As TimeProc, ByVal dwUser As Int32, ByVal uFlags As Int32) As Int32
	Private Declare Function timeKillEvent Lib "winmm.dll" (ByVal uID As Int32) As Int32

	Private Delegate Sub TimeProc(ByVal uID As UInt32, ByVal uMsg As UInt32, ByVal dwUser As UInt32, ByVal dw1 As UInt32, ByVal dw2 As UInt32)

#End Region

#Region "Events"

	Public Event Tick As System.EventHandler

#End Region

#Region "Private Variables"

	''' <summary>
	''' This holds the id returned by timeSetEvent; 0 means no event is running, which is also what
	''' a failed timeSetEvent returns.
	''' </summary>
	Private m_hEvent As Int32
	''' <summary>
	''' This is the period passed to timeBeginPeriod, kept so that timeEndPeriod gets the same value
	''' even after Resolution has changed.
	''' </summary>
	Private m_periodBegun As Int32
	''' <summary>
	''' Keeps the callback delegate reachable, because without this field the garbage collector
	''' could free it while winmm still calls it.
	''' </summary>
	Private m_lpTimeProc As TimeProc

#End Region

#Region "Properties"

	Private m_enabled As Boolean
	Private m_interval As Long
	Private m_resolution As Long

	<System.ComponentModel.Category("Behaviour")> Public Property Enabled() As Boolean
		Get
			Enabled = m_enabled
		End Get
		Set(ByVal Value As Boolean)
			m_enabled = Value
			Reset()
		End Set
	End Property

	Private Overloads Sub Reset()

		If Not ((Not Enabled) Or DesignMode Or (m_interval <= 0)) Then

			' A running event is killed and its period ended before the new one begins, so
			' restarts do not stack periods.
			If (m_hEvent <> 0) Then

				timeKillEvent(m_hEvent)
				timeEndPeriod(m_periodBegun)
			End If

			m_periodBegun = m_resolution
			timeBeginPeriod(m_periodBegun)

			m_lpTimeProc = New TimeProc(AddressOf TimerProc)

			' Flag 1 is TIME_PERIODIC, so the callback repeats every Interval milliseconds until
			' the event is killed.
			m_hEvent = timeSetEvent(m_interval, m_resolution, m_lpTimeProc, 0, 1)
		Else


			If (m_hEvent <> 0) Then

				timeKillEvent(m_hEvent)
				timeEndPeriod(m_periodBegun)
				' The id is zeroed so that a later stop does not kill the event or end the period
				' a second time.
				m_hEvent = 0
			End If

		End If

	End Sub

	''' <summary>
	''' Setting a value of 0 or less stops the timer even while Enabled stays True.
	''' </summary>
	<System.ComponentModel.Category("Behaviour")> Public Property Interval() As Long
		Get
			Interval = m_interval
		End Get
		Set(ByVal Value As Long)
			m_interval = Value
			Reset()
		End Set
	End Property

	<System.ComponentModel.Category("Behaviour")> Public Property Resolution() As Long
		Get
			Resolution = m_resolution
		End Get
		Set(ByVal Value As Long)
			m_resolution = Value
			Reset()
		End Set
	End Property

#End Region


	Private Sub TimerProc(ByVal uID As UInt32, ByVal uMsg As UInt32, ByVal dwUser As UInt32, ByVal dw1 As UInt32, ByVal dw2 As UInt32)
		RaiseEvent Tick(Me, EventArgs.Empty)

	End Sub

End Class
