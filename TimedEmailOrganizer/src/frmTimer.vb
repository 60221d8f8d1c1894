' Runs timed mail rules from a form on a fixed schedule. On load it gets a Redemption RDO session,
' starts a COutlookTimer and subscribes to power and session system events. On each tick, if the
' TimerEnabled setting is on and no run is in progress, it loads the rules for the current profile
' and runs them against the shared session, showing progress through the WorkingOnRule event.
' m_processingRules stops runs from overlapping, and the thread execution state keeps the machine
' awake during a run. Pause and Resume only change the stored setting that the next tick reads.
Imports ElnetoTimers
Imports TEOShared

Public Class frmTimer
	<FlagsAttribute()>
	Private Enum EXECUTION_STATE As UInteger
		ES_AWAYMODE_REQUIRED = &H40
		ES_CONTINUOUS = &H80000000UI
		ES_DISPLAY_REQUIRED = &H2
		ES_SYSTEM_REQUIRED = &H1
	End Enum

	<System.Runtime.InteropServices.DllImport("kernel32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True, EntryPoint:="SetThreadExecutionState")>
	Private Shared Function SetThreadExecutionStateApi(ByVal esFlags As EXECUTION_STATE) As EXECUTION_STATE
	End Function

	' Where there is no kernel32 (Mono on Linux) the machine is not kept awake and the timer goes on.
	Private Shared Function SetThreadExecutionState(ByVal esFlags As EXECUTION_STATE) As EXECUTION_STATE
		Try
			Return SetThreadExecutionStateApi(esFlags)
		Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
			Return 0
		End Try
	End Function

	Private m_rdoSession As Redemption.RDOSession
	Private WithEvents m_timer As COutlookTimer
	Private WithEvents m_timedRules As CTimedRules
	''' <summary>
	''' Guard against a tick starting while the previous run is unfinished; the end of a tick, its
	''' error handler, Pause and Resume all reset it.
	''' </summary>
	Private m_processingRules As Boolean = False
	''' <summary>
	''' Set only once Load has added the handlers, so closing after a failed session start does not
	''' remove handlers that were never added.
	''' </summary>
	Private m_addedSystemEventHandlers As Boolean
	''' <summary>
	''' 536 is 0x218, the Windows power broadcast message.
	''' </summary>
	Private Const WM_POWERBROADCAST = 536
	''' <summary>
	''' Override the WndProc function.
	''' Logs power broadcast messages.
	''' </summary>
	Protected Overrides Sub WndProc(ByRef m As Message)
		On Error GoTo ProcError

		If m.Msg = WM_POWERBROADCAST Then
			Call WriteToLog("TEOEngine.WndProc", "WM_POWERBROADCAST received")
		End If

ProcExit:
		' Every message still goes to the base procedure, including after an error, because the
		' handler resumes at ProcExit.
		MyBase.WndProc(m)
		Exit Sub

ProcError:
		Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TEOEngine.WndProc")
		Resume ProcExit
	End Sub
	Private Sub frmMain_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
		On Error GoTo ProcError

		' Clearing the WithEvents field also detaches the TimerTick handler, so no tick is handled
		' while the form closes.
		m_timer = Nothing
		If m_addedSystemEventHandlers Then
			RemoveHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf m_systemEvents_PowerModeChanged
			RemoveHandler Microsoft.Win32.SystemEvents.SessionEnding, AddressOf m_systemEvents_SessionEnding
		End If

ProcExit:
		Exit Sub

ProcError:
		Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TEOEngine.frmMain.FormClosing")
		Resume ProcExit
	End Sub
	Public Property RDOSession() As Redemption.RDOSession
		Get
			Return m_rdoSession
		End Get
		Set(ByVal value As Redemption.RDOSession)
			m_rdoSession = value
		End Set
	End Property
	Private Sub frmMain_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
		On Error GoTo ProcError

		Dim intTimerGranularity As Integer

		' Stays as the status unless the session turns out to be logged on.
		Me.lblStatusValue.Text = "Failed to start"
		If m_rdoSession Is Nothing Then
			' A session is created only if a caller has not already set the RDOSession property.
			m_rdoSession = StartRDOSession("TEOEngine")
		End If
		If Not (m_rdoSession Is Nothing) AndAlso m_rdoSession.LoggedOn Then
			If CBool(GetSetting(SharedGlobals.YSUtil_GetAppTitle(), "TimedEmailOrganizer", "TimerEnabled", True)) Then
				Me.lblStatusValue.Text = "Running"
				Me.lblProgressValue.Text = "Idle"
			Else
				Me.lblStatusValue.Text = "Paused"
				Me.lblProgressValue.Text = "Idle"
			End If
			m_timer = New COutlookTimer
			intTimerGranularity = CInt(GetSetting(SharedGlobals.YSUtil_GetAppTitle(), "TimedEmailOrganizer", "TimerGranularity", 15))
			' TimerGranularity is in minutes; the default of 15 gives 60000 × 15 = 900000 ms.
			m_timer.Interval = 60000 * intTimerGranularity
			m_timer.StartTimer()
			AddHandler Microsoft.Win32.SystemEvents.PowerModeChanged, AddressOf m_systemEvents_PowerModeChanged
			AddHandler Microsoft.Win32.SystemEvents.SessionEnding, AddressOf m_systemEvents_SessionEnding
			m_addedSystemEventHandlers = True
		Else
			' If RDOSession not logged in then close program.  No need to bring up error message.
			' The user will usually see one from RDOSession class.
			Me.Close()
		End If

ProcExit:
		Exit Sub

ProcError:
		Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TEOEngine.frmMain.Load")
		Resume ProcExit
	End Sub
	Private Sub m_timer_TimerTick() Handles m_timer.TimerTick
		On Error GoTo ProcError

		Dim nowTime As Date
		Dim CurProfile As String = ""

		' The setting is read on every tick, so pausing takes effect without stopping the timer.
		If CBool(GetSetting(SharedGlobals.YSUtil_GetAppTitle(), "TimedEmailOrganizer", "TimerEnabled", True)) Then
			If m_processingRules Then
				Call WriteToLog("TEOEngine.TimerTick", "Timer ticked but still processing rules from last time")
			Else
				' With ES_CONTINUOUS the machine stays awake for the whole run; the call below
				' clears it once the rules are done.
				SetThreadExecutionState(EXECUTION_STATE.ES_CONTINUOUS Or EXECUTION_STATE.ES_SYSTEM_REQUIRED)
				m_processingRules = True
				CurProfile = GetSetting("ElnetoSoftware", "ElnetoSoftware", "CurrentProfile", "")
				' With no current profile no rules run, but the guard and keep-awake state are
				' still reset below.
				If (CurProfile <> "") Then
					Me.lblProgressValue.Text = "Loading Rules"
					m_timedRules = New CTimedRules
					If m_timedRules.Load("") Then
						' TimerCanSaveRules is written only after the rules load successfully.
						SaveSetting(SharedGlobals.YSUtil_GetAppTitle(), "TimedEmailOrganizer", "TimerCanSaveRules", "True")
						Me.lblProgressValue.Text = "Executing rules"
						Call WriteToLog("TEOEngine.TimerTick", "Timer ticked for all " & m_timedRules.Count & " rules")
						m_timedRules.ExecuteAllRules(m_rdoSession, True)
						Call WriteToLog("TEOEngine.TimerTick", "Timer complete")
						nowTime = Now
						Me.lblProgressValue.Text = "Finished executing rules at " & nowTime
						SaveSetting(SharedGlobals.YSUtil_GetAppTitle(), "TimedEmailOrganizer", "EngineLastRanAt", nowTime)
					End If
					' Released whether or not loading succeeded, so WorkingOnRule events belong to
					' one run only.
					m_timedRules = Nothing
				End If

				m_processingRules = False
				SetThreadExecutionState(EXECUTION_STATE.ES_CONTINUOUS)
			End If
		End If


ProcExit:
		Exit Sub

ProcError:
		Call YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TEOEngine.Timer_Tick")
		' Restores the same state as the normal end of a tick, so the next tick can start a run.
		m_processingRules = False
		SetThreadExecutionState(EXECUTION_STATE.ES_CONTINUOUS)
		Me.lblProgressValue.Text = "Idle"
		Resume ProcExit
	End Sub
	Private Sub m_timedRules_WorkingOnRule(ByVal ruleIndex) Handles m_timedRules.WorkingOnRule
		' Errors here are skipped, so a failed progress update does not interrupt the rule run
		' raising the event.
		On Error Resume Next

		Dim intPercent As Integer

		Me.lblProgressValue.Text = "Rule " & ruleIndex & " of " & m_timedRules.Count
		' For example, rule 3 of 12 gives (3 / 12) × 100 = 25 percent.
		intPercent = (ruleIndex / m_timedRules.Count) * 100
		Me.ProgressBar1.Value = intPercent
		Me.Refresh()
	End Sub
	Private Sub cmdPause_Click(sender As Object, e As EventArgs) Handles cmdPause.Click
		Call SaveSetting(SharedGlobals.YSUtil_GetAppTitle(), "TimedEmailOrganizer", "TimerEnabled", False)
		Me.lblStatusValue.Text = "Paused"
		' Clears the run guard and the keep-awake request, the same reset the tick does after a
		' run.
		m_processingRules = False
		SetThreadExecutionState(EXECUTION_STATE.ES_CONTINUOUS)
	End Sub
	Private Sub cmdResume_Click(sender As Object, e As EventArgs) Handles cmdResume.Click
		Call SaveSetting(SharedGlobals.YSUtil_GetAppTitle(), "TimedEmailOrganizer", "TimerEnabled", True)
		Me.lblStatusValue.Text = "Running"
		m_processingRules = False
		SetThreadExecutionState(EXECUTION_STATE.ES_CONTINUOUS)
	End Sub
	Private Sub cmdOk_Click(sender As Object, e As EventArgs) Handles cmdOk.Click
		' Only hides the form; the timer and session stay active.
		Me.Hide()
	End Sub
	Public Sub m_systemEvents_PowerModeChanged(ByVal sender As Object, ByVal e As Microsoft.Win32.PowerModeChangedEventArgs)
		' Power changes go to the report, while other events here go to the log.
		Call WriteToReport("Power mode changed: " & e.Mode.ToString, True)
	End Sub
	Public Sub m_systemEvents_SessionEnding(ByVal sender As Object, ByVal e As Microsoft.Win32.SessionEndingEventArgs)
		Call WriteToLog("TEOEngine.SystemEvents.SessionEngine", "User is logging off: " & e.Reason)
	End Sub
	Private Sub frmMain_VisibleChanged(sender As Object, e As EventArgs) Handles Me.VisibleChanged
		' The ShowEngineWanted setting, default hidden, overrides any show request; a hide stays.
		If Me.Visible Then Me.Visible = CBool(GetSetting(SharedGlobals.YSUtil_GetAppTitle(), "TimedEmailOrganizer", "ShowEngineWanted", "False"))
		Call WriteToLog("TEOEngine", "Embedded TEOEngine visible: " & Me.Visible)
	End Sub
End Class
