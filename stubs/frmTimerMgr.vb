' Stand-in for the outside library's timer manager (MideViaLib.frmTimerMgr, reached as TimerMgr):
' not a form here, since files import its members. One Windows Forms timer per timer type ticks its subscribers on the thread that subscribed
' first, which is the UI thread.
Namespace MideViaLib

    Public Interface ITimer
        ReadOnly Property SubscriberName As String
        Sub TimerHandler(ByRef eTimerType As frmTimerMgr.TIMER_TYPE, ByRef dblTimerValue As Double)
    End Interface

    Public Class frmTimerMgr

        Public Enum TIMER_TYPE
            TMR_ALL = 0
            TMR_0100
            TMR_21900
            TIMER_ALIVE
            TIMER_PERIODIC_10
            TTY_SMTP
            MEDIUM_TIMER
        End Enum

        ''' <summary>Interval of each timer type in milliseconds.</summary>
        Private Shared Function IntervalOf(ByVal eType As TIMER_TYPE) As Integer
            Select Case eType
                Case TIMER_TYPE.TMR_0100 : Return 100
                Case TIMER_TYPE.TMR_21900 : Return 21900
                Case TIMER_TYPE.TIMER_ALIVE : Return 10000
                Case TIMER_TYPE.TIMER_PERIODIC_10 : Return 10000
                Case TIMER_TYPE.TTY_SMTP : Return 1000
                Case TIMER_TYPE.MEDIUM_TIMER : Return 5000
                Case Else : Return 200
            End Select
        End Function

        Private ReadOnly m_dicTimers As New Dictionary(Of TIMER_TYPE, Timer)
        Private ReadOnly m_dicSubscribers As New Dictionary(Of TIMER_TYPE, List(Of ITimer))

        ''' <summary>With bUnique, a subscriber already on this timer is not added twice.</summary>
        Public Sub Subscribe(ByVal oSubscriber As ITimer, ByVal eType As TIMER_TYPE, Optional ByVal bUnique As Boolean = True)
            If eType = TIMER_TYPE.TMR_ALL Then Return
            If Not m_dicSubscribers.ContainsKey(eType) Then
                m_dicSubscribers(eType) = New List(Of ITimer)
                Dim oTimer As New Timer With {.Interval = IntervalOf(eType)}
                AddHandler oTimer.Tick, Sub() Tick(eType)
                m_dicTimers(eType) = oTimer
                oTimer.Start()
            End If
            If bUnique AndAlso m_dicSubscribers(eType).Contains(oSubscriber) Then Return
            m_dicSubscribers(eType).Add(oSubscriber)
        End Sub

        ''' <summary>Removes the subscriber from one timer type, or from all of them with TMR_ALL.</summary>
        Public Sub Unsubscribe(ByVal oSubscriber As ITimer, Optional ByVal eType As TIMER_TYPE = TIMER_TYPE.TMR_ALL)
            For Each kv As KeyValuePair(Of TIMER_TYPE, List(Of ITimer)) In m_dicSubscribers
                If eType = TIMER_TYPE.TMR_ALL OrElse kv.Key = eType Then kv.Value.RemoveAll(Function(o) o Is oSubscriber)
            Next
        End Sub

        Private Sub Tick(ByVal eType As TIMER_TYPE)
            Dim dblSeconds As Double = m_dicTimers(eType).Interval / 1000.0
            For Each oSubscriber As ITimer In m_dicSubscribers(eType).ToArray()
                ' A subscriber removed by an earlier handler of this tick gets no call.
                If m_dicSubscribers(eType).Contains(oSubscriber) Then oSubscriber.TimerHandler(eType, dblSeconds)
            Next
        End Sub

    End Class

End Namespace
