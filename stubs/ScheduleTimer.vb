' Stand-in for the "Schedule" timer library (not served) and the maker's Ralvaria.ScheduleTimer
' helper: a ScheduleTimer that fires each job's delegate at the times of its ScheduledTime, which
' is one cron expression parsed with NCrontab.
Namespace Schedule

    ''' <summary>
    ''' One recurring time: a cron expression of five fields (minute hour day month weekday) or six
    ''' (second first), in local time.
    ''' </summary>
    Public Class ScheduledTime
        Private m_Cron As NCrontab.CrontabSchedule
        Private m_sExpression As String

        Public Sub New(ByVal sCronExpression As String)
            m_sExpression = If(sCronExpression, "").Trim
            Dim iFields As Integer = m_sExpression.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries).Length
            If iFields = 6 Then
                m_Cron = NCrontab.CrontabSchedule.Parse(m_sExpression, New NCrontab.CrontabSchedule.ParseOptions With {.IncludingSeconds = True})
            ElseIf iFields = 5 Then
                m_Cron = NCrontab.CrontabSchedule.Parse(m_sExpression)
            Else
                Throw New FormatException("Cron expression '" & m_sExpression & "' must have 5 or 6 fields")
            End If
        End Sub

        ''' <summary>The first time strictly after dtAfter.</summary>
        Public Function NextRunTime(ByVal dtAfter As DateTime) As DateTime
            Return m_Cron.GetNextOccurrence(dtAfter)
        End Function

        Public Overrides Function ToString() As String
            Return m_sExpression
        End Function
    End Class

    Public Class ScheduledEventArgs
        Inherits EventArgs
        Public ReadOnly EventTime As DateTime
        Public Sub New(ByVal dtEventTime As DateTime)
            EventTime = dtEventTime
        End Sub
    End Class

    Public Class ExceptionEventArgs
        Inherits EventArgs
        Public ReadOnly EventTime As DateTime
        Public ReadOnly [Error] As Exception
        Public Sub New(ByVal dtEventTime As DateTime, ByVal ex As Exception)
            EventTime = dtEventTime
            [Error] = ex
        End Sub
    End Class

    ''' <summary>
    ''' Jobs run one after another on a thread-pool thread of a single System.Threading.Timer,
    ''' which is re-armed for the earliest next time after each round (so runs never overlap).
    ''' For each due job Elapsed is raised, then the delegate is called with its arguments; an
    ''' exception from the delegate raises Error. A missed time (e.g. while stopped) is not
    ''' made up: the next time is counted from the moment of the run.
    ''' </summary>
    Public Class ScheduleTimer
        Implements IDisposable

        Private Class Job
            Public Time As ScheduledTime
            Public Method As [Delegate]
            Public Args As Object()
            Public NextRun As DateTime
        End Class

        ' Longest single wait, so a changed clock is noticed within this time.
        Private Const MAX_WAIT_MS As Long = 60000

        Private ReadOnly m_Lock As New Object
        Private m_Jobs As New List(Of Job)
        Private m_Timer As System.Threading.Timer
        Private m_bRunning As Boolean = False
        Private m_bDisposed As Boolean = False

        Public Event Elapsed As EventHandler(Of ScheduledEventArgs)
        Public Event [Error] As EventHandler(Of ExceptionEventArgs)

        Public Sub New()
            m_Timer = New System.Threading.Timer(AddressOf OnTimer, Nothing, Timeout.Infinite, Timeout.Infinite)
        End Sub

        Public Sub AddJob(ByVal time As ScheduledTime, ByVal method As [Delegate], ByVal ParamArray args As Object())
            If time Is Nothing Then Throw New ArgumentNullException("time")
            If method Is Nothing Then Throw New ArgumentNullException("method")
            SyncLock m_Lock
                m_Jobs.Add(New Job With {.Time = time, .Method = method, .Args = args, .NextRun = time.NextRunTime(DateTime.Now)})
                If m_bRunning Then Arm()
            End SyncLock
        End Sub

        Public Sub ClearJobs()
            SyncLock m_Lock
                m_Jobs.Clear()
                If m_bRunning Then Arm()
            End SyncLock
        End Sub

        Public Sub Start()
            SyncLock m_Lock
                If m_bDisposed Then Throw New ObjectDisposedException("ScheduleTimer")
                Dim dtNow As DateTime = DateTime.Now
                For Each j As Job In m_Jobs
                    j.NextRun = j.Time.NextRunTime(dtNow)
                Next
                m_bRunning = True
                Arm()
            End SyncLock
        End Sub

        Public Sub [Stop]()
            SyncLock m_Lock
                m_bRunning = False
                If Not m_bDisposed Then m_Timer.Change(Timeout.Infinite, Timeout.Infinite)
            End SyncLock
        End Sub

        ' Call with m_Lock held.
        Private Sub Arm()
            If m_bDisposed Then Exit Sub
            If Not m_bRunning OrElse m_Jobs.Count = 0 Then
                m_Timer.Change(Timeout.Infinite, Timeout.Infinite)
                Exit Sub
            End If
            Dim dtFirst As DateTime = DateTime.MaxValue
            For Each j As Job In m_Jobs
                If j.NextRun < dtFirst Then dtFirst = j.NextRun
            Next
            Dim lWait As Long = CLng(Math.Ceiling((dtFirst - DateTime.Now).TotalMilliseconds))
            If lWait < 0 Then lWait = 0
            If lWait > MAX_WAIT_MS Then lWait = MAX_WAIT_MS
            m_Timer.Change(lWait, Timeout.Infinite)
        End Sub

        Private Sub OnTimer(ByVal state As Object)
            Dim lDue As New List(Of Job)
            SyncLock m_Lock
                If Not m_bRunning OrElse m_bDisposed Then Exit Sub
                Dim dtNow As DateTime = DateTime.Now
                For Each j As Job In m_Jobs
                    If j.NextRun <= dtNow Then lDue.Add(j)
                Next
            End SyncLock
            For Each j As Job In lDue
                Dim dtEvent As DateTime = j.NextRun
                Try
                    RaiseEvent Elapsed(Me, New ScheduledEventArgs(dtEvent))
                Catch ex As Exception
                    RaiseError(dtEvent, ex)
                End Try
                Try
                    j.Method.DynamicInvoke(j.Args)
                Catch ex As Exception
                    Dim exReal As Exception = ex
                    If TypeOf ex Is System.Reflection.TargetInvocationException AndAlso ex.InnerException IsNot Nothing Then
                        exReal = ex.InnerException
                    End If
                    RaiseError(dtEvent, exReal)
                End Try
                SyncLock m_Lock
                    j.NextRun = j.Time.NextRunTime(If(DateTime.Now > dtEvent, DateTime.Now, dtEvent))
                End SyncLock
            Next
            SyncLock m_Lock
                If m_bRunning Then Arm()
            End SyncLock
        End Sub

        Private Sub RaiseError(ByVal dtEvent As DateTime, ByVal ex As Exception)
            Try
                RaiseEvent [Error](Me, New ExceptionEventArgs(dtEvent, ex))
            Catch
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock m_Lock
                If m_bDisposed Then Exit Sub
                m_bRunning = False
                m_bDisposed = True
                m_Jobs.Clear()
                m_Timer.Dispose()
            End SyncLock
        End Sub
    End Class

End Namespace

Namespace Ralvaria.ScheduleTimer

    Public Module modScheduleTimer

        ''' <summary>
        ''' The interval text is one or more cron expressions separated by ';' (blank parts are
        ''' skipped). Each has 5 fields "minute hour day-of-month month day-of-week" or 6 with a
        ''' leading seconds field, in NCrontab syntax, local time. Example: "0 7 * * 1-5;30 12 * * 6"
        ''' runs at 07:00 on weekdays and 12:30 on Saturdays. A bad expression throws.
        ''' </summary>
        Public Function BuildIntervalFromString(ByVal sInterval As String) As List(Of Global.Schedule.ScheduledTime)
            Dim lRet As New List(Of Global.Schedule.ScheduledTime)
            For Each sPart As String In If(sInterval, "").Split(";"c)
                If sPart.Trim <> "" Then
                    lRet.Add(New Global.Schedule.ScheduledTime(sPart.Trim))
                End If
            Next
            Return lRet
        End Function

    End Module

End Namespace
