' Runs timed email rules from a form that stays resident. Load starts a Windows Forms timer, hooks
' the static power and session events, and schedules the first visibility change. Each tick
' re-reads the stored settings for visibility and for paused or running. It then opens or reuses a
' MAPI RDO session, loads and runs every rule while keeping the machine awake, and retunes the
' timer interval. The Pause and Resume buttons only write the setting that the next tick reads.
' FormClosing logs off the session, disposes the timer and removes the event handlers.
Option Strict Off
Option Explicit On

Imports System
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Redemption
Imports C1.Win.C1Input
Imports TEOShared
Imports TEOShared.SharedGlobals

Public Class frmMain
    Private m_rdoSession As RDOSession
    ''' <summary>
    ''' Set True only after a session is confirmed logged on. It is cleared when the session drops
    ''' or a tick fails, which forces a new session on the next tick.
    ''' </summary>
    Private m_rdoSessionIsValid As Boolean = False
    ''' <summary>
    ''' Marks a rule run in progress. A tick that sees it set skips the run and only logs.
    ''' </summary>
    Private m_processingRules As Boolean = False
    ''' <summary>
    ''' A Windows Forms timer, so Tick and the rules it runs execute on the UI thread.
    ''' </summary>
    Private WithEvents m_timer As Timer
    ''' <summary>
    ''' Declared WithEvents so WorkingOnRule reaches the form. It holds a value only while a run is
    ''' in progress.
    ''' </summary>
    Private WithEvents m_timedRules As CTimedRules
    ''' <summary>
    ''' SystemEvents are static and hold the form until their handlers are removed. This flag lets
    ''' closing remove only handlers that Load actually added.
    ''' </summary>
    Private m_addedSystemEventHandlers As Boolean
    Private Declare Auto Function SetThreadExecutionStateApi Lib "kernel32.dll" Alias "SetThreadExecutionState" (
   ByVal esFlags As EXECUTION_STATE) As EXECUTION_STATE

    ' Where there is no kernel32 (Mono on Linux) the machine is not kept awake and the engine goes on.
    Private Function SetThreadExecutionState(ByVal esFlags As EXECUTION_STATE) As EXECUTION_STATE
        ' The return value is the previous execution state; 0 means there was none.
        Try
            Return SetThreadExecutionStateApi(esFlags)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Return 0
        End Try
    End Function

    ' Bitmasks
    <FlagsAttribute()>
    Private Enum EXECUTION_STATE As UInteger
        ES_AWAYMODE_REQUIRED = &H40
        ''' <summary>
        ''' Because ES_CONTINUOUS is included, a state stays in force until the next ES_CONTINUOUS
        ''' call. Passing ES_CONTINUOUS alone clears the extra flags.
        ''' </summary>
        ES_CONTINUOUS = &H80000000UI
        ES_DISPLAY_REQUIRED = &H2
        ES_SYSTEM_REQUIRED = &H1
    End Enum

    ''' <summary>
    ''' Used only to log power broadcasts; the message is never handled here.
    ''' </summary>
    Private Const WM_POWERBROADCAST As Integer = &H218

    Protected Overrides Sub WndProc(ByRef m As Message)
        On Error GoTo eh
        If (m.Msg = WM_POWERBROADCAST) Then
            WriteToLog("TEOEngine.WndProc", "WM_POWERBROADCAST received")
        End If

        ' Every message, including power broadcasts, must reach the base class, or the form stops
        ' handling input and painting.
        MyBase.WndProc(m)
        Exit Sub
eh:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TEOEngine.WndProc")
    End Sub

    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        On Error GoTo eh
        If (Not (m_rdoSession) Is Nothing) Then
            ' Logoff is called only on a live session. The reference is then dropped whether or
            ' not the session was logged on.
            If (m_rdoSession.LoggedOn) Then
                m_rdoSession.Logoff()
                WriteToLog("TEOEngine", "Logged off of MAPI session")
            End If

            m_rdoSession = Nothing
        End If

        ' A started timer stays rooted and keeps ticking until it is disposed.
        If (Not (m_timer) Is Nothing) Then m_timer.Dispose()
        m_timer = Nothing

        ' Load may fail before it adds the handlers. In that case there is nothing to remove.
        If Not m_addedSystemEventHandlers Then
            Exit Sub
        End If
        RemoveHandler SystemEvents.PowerModeChanged, AddressOf m_systemEvents_PowerModeChanged
        RemoveHandler SystemEvents.SessionEnding, AddressOf m_systemEvents_SessionEnding
        Exit Sub
eh:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TEOEngine.frmMain.FormClosing")
    End Sub

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        On Error GoTo eh
        ' This text remains only if reading the setting below raises an error.
        lblStatusValue.Text = "Failed to start"

        ' When the setting has never been stored, the default True means the engine is running.
        If CBool(GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "TimerEnabled", True)) Then
            lblStatusValue.Text = "Running"
            lblProgressValue.Text = "Idle"
        Else
            lblStatusValue.Text = "Paused"
            lblProgressValue.Text = "Idle"
        End If

        m_timer = New Timer
        ' The first tick comes after 1 × 60000 ms, that is one minute. From then on,
        ' TimerGranularity sets the interval.
        Dim interval As Integer = 1
        m_timer.Interval = (60000 * interval)
        m_timer.Start()
        AddHandler SystemEvents.PowerModeChanged, AddressOf m_systemEvents_PowerModeChanged
        AddHandler SystemEvents.SessionEnding, AddressOf m_systemEvents_SessionEnding
        m_addedSystemEventHandlers = True

        Dim bShowEngineWanted As Boolean = CBool(GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "ShowEngineWanted", True))
        ' Applied once the start has shown the form: a Visible set during Load is undone by that show.
        BeginInvoke(New Action(Of Boolean)(AddressOf SetVisibleCore), bShowEngineWanted)

        Exit Sub
eh:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TEOEngine.frmMain.Load")
    End Sub

    Private Sub m_timer_Tick() Handles m_timer.Tick
        On Error GoTo eh
        Dim bShowEngineWanted As Boolean = CBool(GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "ShowEngineWanted", True))
        ' Visibility is re-applied on every tick, so a hide or show made elsewhere is overridden
        ' by the stored setting within one interval.
        Visible = bShowEngineWanted


        If CBool(GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "TimerEnabled", True)) Then
            If m_processingRules Then
                WriteToLog("TEOEngine.Timer.Tick", "Timer ticked but still processing rules from last time")
            Else
                ' The session is created lazily and reused while it stays logged on. A failed
                ' attempt, or a session that has since dropped, is retried on the next tick.
                If m_rdoSessionIsValid AndAlso Not m_rdoSession.LoggedOn Then m_rdoSessionIsValid = False
                If (Not m_rdoSessionIsValid) Then
                    m_rdoSession = StartRDOSession("TEOEngine")
                    If Not (m_rdoSession Is Nothing) AndAlso m_rdoSession.LoggedOn Then
                        WriteToLog("TEOEngine.Timer.Tick", "Successfully established RDOSession")
                        m_rdoSessionIsValid = True
                    ElseIf m_rdoSession Is Nothing Then
                        WriteToLog("TEOEngine.Timer.Tick", "Warning: Could not start engine timer")
                    ElseIf Not (m_rdoSession.LoggedOn) Then
                        WriteToLog("TEOEngine.Timer.Tick", "Warning: Could not start engine timer (not logged on)")
                    End If
                End If
                If m_rdoSessionIsValid Then
                    ' With ES_CONTINUOUS the machine stays awake for the whole run; the call below
                    ' clears it once the rules are done.
                    SetThreadExecutionState(EXECUTION_STATE.ES_CONTINUOUS Or EXECUTION_STATE.ES_SYSTEM_REQUIRED)
                    m_processingRules = True

                    ' Rules are loaded only after CurrentProfile has been stored under a separate
                    ' application key. Otherwise the run is skipped, but the flag and execution
                    ' state below are still reset.
                    If GetSetting("ElnetoSoftware", "ElnetoSoftware", "CurrentProfile", "") <> "" Then
                        lblProgressValue.Text = "Loading Rules"
                        m_timedRules = New CTimedRules
                        If m_timedRules.Load("") Then
                            ' Written only after the rules load successfully.
                            SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "TimerCanSaveRules", "True")
                            lblProgressValue.Text = "Executing rules"
                            WriteToLog("TEOEngine.Timer.Tick", "Timer ticked for all " & m_timedRules.Count & " rules")
                            m_timedRules.ExecuteAllRules(m_rdoSession, True)
                            WriteToLog("TEOEngine.Timer.Tick", "Timer complete")
                            Dim dt As DateTime = Now
                            lblProgressValue.Text = "Finished executing rules at " & CStr(dt)
                            SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "EngineLastRanAt", CStr(dt))
                        Else
                            WriteToLog("TEOEngine.Timer.Tick", "Warning: Failed to load rules")
                        End If
                        ' Dropping the reference detaches the WorkingOnRule handler until the next
                        ' run.
                        m_timedRules = Nothing
                    Else
                        WriteToLog("TEOEngine.Timer.Tick", "Warning: CurrentProfile not yet initialized")
                    End If
                    m_processingRules = False
                    SetThreadExecutionState(EXECUTION_STATE.ES_CONTINUOUS)
                End If
            End If
        End If

        ' Defaults to 2 minutes. For example, a setting of 5 gives 300000 ms. That differs from
        ' the current 60000, so the timer restarts with the new interval and the log reads 5
        ' minutes. The first tick after Load always changes the interval unless the setting is 1.
        Dim timerGranularity As Integer = CType(GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "TimerGranularity", 2), Integer)
        timerGranularity = (60000 * timerGranularity)
        If (m_timer.Interval <> timerGranularity) Then
            WriteToLog("TEOEngine.Timer.Tick", "Changing timer granularity to every " & CInt(timerGranularity / 60000) & " minutes")
            m_timer.Stop()
            m_timer.Interval = timerGranularity
            m_timer.Start()
        End If
        Exit Sub
' The flags and the execution state are reset here so that an error does not block later ticks,
' leave a failed session in use or keep the machine awake.
eh:
        YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "TEOEngine.Timer_Tick")
        m_processingRules = False
        m_rdoSessionIsValid = False
        SetThreadExecutionState(EXECUTION_STATE.ES_CONTINUOUS)
        lblProgressValue.Text = "Idle"
    End Sub

    ''' <summary>
    ''' Example: rule 3 of 12 gives 3 / 12 × 100 = 25 on the bar. Resume Next skips any conversion
    ''' or range error, so a progress update cannot stop a rule run.
    ''' </summary>
    Private Sub m_timedRules_WorkingOnRule(ruleIndex As Object) Handles m_timedRules.WorkingOnRule
        On Error Resume Next
        lblProgressValue.Text = "Rule " & ruleIndex & " of " & m_timedRules.Count
        Dim nPct As Integer = CDbl(ruleIndex / m_timedRules.Count) * 100
        ProgressBar1.Value = nPct
        ' The rules run synchronously on the UI thread, so the form repaints only when Refresh
        ' forces it.
        Refresh()
    End Sub

    ''' <summary>
    ''' Pausing takes effect at the next tick, which reads TimerEnabled. Clearing the flag and the
    ''' execution state here ends the keep-awake request at once.
    ''' </summary>
    Private Sub cmdPause_Click(sender As Object, e As EventArgs) Handles cmdPause.Click
        SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "TimerEnabled", "False")
        lblStatusValue.Text = "Paused"
        m_processingRules = False
        SetThreadExecutionState(EXECUTION_STATE.ES_CONTINUOUS)
    End Sub

    ''' <summary>
    ''' Resuming likewise waits for the next tick. Clearing the in-progress flag lets that tick
    ''' start a run.
    ''' </summary>
    Private Sub cmdResume_Click(sender As Object, e As EventArgs) Handles cmdResume.Click
        SaveSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "TimerEnabled", "True")
        lblStatusValue.Text = "Running"
        m_processingRules = False
        SetThreadExecutionState(EXECUTION_STATE.ES_CONTINUOUS)
    End Sub

    Private Sub cmdOk_Click(sender As Object, e As EventArgs) Handles cmdOk.Click
        ' Only hides the form; the timer keeps running. If ShowEngineWanted is True, the next tick
        ' shows the form again.
        Hide()
    End Sub

    ''' <summary>
    ''' Public because it is attached by AddressOf in Load; it only writes the new power mode to the
    ''' report.
    ''' </summary>
    Public Sub m_systemEvents_PowerModeChanged(sender As Object, e As PowerModeChangedEventArgs)
        WriteToReport("Power mode changed: " & e.Mode.ToString, True)
    End Sub

    ''' <summary>
    ''' Only logs the reason as its numeric enum value; the session end is not cancelled or delayed.
    ''' </summary>
    Public Sub m_systemEvents_SessionEnding(sender As Object, e As SessionEndingEventArgs)
        WriteToLog("TEOEngine.SystemEvents.SessionEngine", "User is logging off: " & CInt(e.Reason))
    End Sub

    ''' <summary>
    ''' Only logs the stored wish against the actual visibility; nothing is changed here.
    ''' </summary>
    Private Sub frmMain_VisibleChanged(sender As Object, e As EventArgs) Handles MyBase.VisibleChanged
        Dim bShowEngineWanted As Boolean

        Dim bShowEngineActual As Boolean
        Dim setting As String

        ' The default is the string "True" here and the Boolean True elsewhere; CBool turns either
        ' into True.
        setting = GetSetting(YSUtil_GetAppTitle, "TimedEmailOrganizer", "ShowEngineWanted", "True")
        bShowEngineWanted = CBool(setting)

        WriteToLog("TEOEngine.VisibleChanged", "TEOEngine visible wanted: " & bShowEngineWanted)
        bShowEngineActual = Visible
        WriteToLog("TEOEngine.VisibleChanged", "TEOEngine visible: " & bShowEngineActual)

    End Sub
End Class
