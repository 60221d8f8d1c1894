' Stands in for the host's timer library (ElnetoTimers): a timer that ticks on the Outlook (UI)
' thread, here a System.Windows.Forms.Timer.
Namespace ElnetoTimers

    Public Class COutlookTimer
        Private WithEvents m_timer As New System.Windows.Forms.Timer

        Public Event TimerTick()

        ''' <summary>Milliseconds between ticks.</summary>
        Public Property Interval As Integer
            Get
                Return m_timer.Interval
            End Get
            Set(value As Integer)
                m_timer.Interval = value
            End Set
        End Property

        Public Sub StartTimer()
            m_timer.Start()
        End Sub

        Private Sub m_timer_Tick(sender As Object, e As EventArgs) Handles m_timer.Tick
            RaiseEvent TimerTick()
        End Sub
    End Class

End Namespace
