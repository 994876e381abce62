''' <summary>
''' Fires a repeating job trigger at fixed minute slots, computed within each hour or within each
''' day from an Offset and an Interval in minutes. InitScheduler stores the settings and calls
''' CalculateTimer, which picks the hourly or daily calculation. That calculation sets _NextSchedule
''' and arms a one-shot System.Threading.Timer. When the timer fires, ScheduleTrigger_Event raises
''' ScheduleTrigger and then calls CalculateTimer again, so each run arms the next without further
''' calls from outside.
''' </summary>
Public Class lornetra_live_Scheduler
    Private _JobID As Integer
    Private _Resolution As DataResolution
    Private _Interval As Integer
    Private _Offset As Integer
    ''' <summary>
    ''' Next computed run time; both schedule calculators overwrite it before arming the timer.
    ''' </summary>
    Private _NextSchedule As DateTime
    Private _LastSchedule As DateTime


    ''' <summary>
    ''' Holds the current one-shot timer; each reschedule replaces it, and keeping the reference
    ''' stops the waiting timer from being garbage collected.
    ''' </summary>
    Private _timer As System.Threading.Timer
#Region "Declare Events"
    Public Event ScheduleTrigger(ByVal JobID As Integer)
    Public Event UpdateStatus(ByVal JobID As Integer, ByVal JobLastRun As DateTime, ByVal JobNextRun As DateTime)
    Public Event AddHistoryMessage(ByVal JobID As Integer, ByVal Status As String, ByVal Message As String)
#End Region

    ''' <summary>
    ''' Must be called first: the schedule calculations read the stored Offset, Interval and
    ''' Resolution, and nothing else arms the first timer.
    ''' </summary>
    Sub InitScheduler(ByVal JobID As Integer, ByVal Resolution As DataResolution, ByVal Interval As Integer, ByVal Offset As Integer)
        Try
            _JobID = JobID
            _Resolution = Resolution
            _Interval = Interval
            _Offset = Offset
            CalculateTimer()
        Catch ex As Exception

        End Try
    End Sub
    Sub CalculateTimer()

        Try
            Select Case _Resolution
                Case DataResolution.Timer
                    Calculate_Time_Schedule()
                Case DataResolution.Dage
                    Calculate_Dage_Schedule()
                ' Uger has no branch body, so with that resolution no timer is armed and
                ' ScheduleTrigger never fires.
                Case DataResolution.Uger
            End Select
        Catch ex As Exception

        End Try
    End Sub
    Sub Calculate_Time_Schedule()
        Try
            Dim curDate As DateTime = DateTime.Now
            'Going to look up the correct timer to spawn next trigger
            Dim MinOptions As Integer = _Offset
            ' Walks Offset, Offset+Interval and so on until passing the current minute. With
            ' Offset 5 and Interval 15, at 10:22 the slots 5, 20, 35 stop at 35, giving 10:35. At
            ' 10:52 the walk reaches 65, giving 11:05.
            While MinOptions <= 60
                If MinOptions > curDate.Minute Then
                    Exit While
                End If
                MinOptions += _Interval
            End While

            ' A slot of exactly 60 is kept and lands on the top of the next hour: Offset 0 and
            ' Interval 20 at 10:45 gives 11:00.
            If MinOptions > 60 Then
                _NextSchedule = New DateTime(curDate.Year, curDate.Month, curDate.Day, curDate.Hour, 0, 0)
                _NextSchedule = _NextSchedule.AddHours(1)
                _NextSchedule = _NextSchedule.AddMinutes(_Offset)
                Console.WriteLine("JobID " & _JobID & " Schedule Reset, interval can't be inside the hour")
            Else
                ' Seconds are dropped, so the delay computed below is shortened by the seconds
                ' already elapsed in the current minute.
                _NextSchedule = New DateTime(curDate.Year, curDate.Month, curDate.Day, curDate.Hour, curDate.Minute, 0).AddMinutes(MinOptions - curDate.Minute)
            End If
            Console.WriteLine("JobID " & _JobID & " Next Run : " & _NextSchedule & " Offset=" & _Offset & " Interval=" & _Interval)
            RaiseEvent AddHistoryMessage(_JobID, "Next Schedule", "Next Run : " & _NextSchedule & " Offset=" & _Offset & " Interval=" & _Interval)
            Dim ts As TimeSpan = _NextSchedule.Subtract(DateTime.Now)


            Dim tsc As New System.Threading.TimerCallback(Sub() ScheduleTrigger_Event())
            ' A period of 0 makes the timer fire only once; the due time is the delay in
            ' milliseconds, which fits in Integer for up to a day ahead.
            _timer = New System.Threading.Timer(tsc, Nothing, CInt(ts.TotalMilliseconds), 0)
        Catch ex As Exception
            Console.WriteLine("JobID " & _JobID & " Error in Calculate_Time_Schedule" & ex.Message)
            RaiseEvent AddHistoryMessage(_JobID, "Error", "Error in Calculate_Time_Schedule" & ex.Message)
        End Try


    End Sub

    Sub Calculate_Dage_Schedule()
        Try
            Dim curDate As DateTime = DateTime.Now
            'Going to look up the correct timer to spawn next trigger
            Dim MinOptions As Integer
            Dim ts2 As TimeSpan = curDate.Subtract(New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 0, 0, 0))
            ' Minutes since midnight, truncated toward zero.
            Dim CurrentMin As Integer = CInt(Fix(ts2.TotalMinutes))
            MinOptions = _Offset
            ' Same walk over the whole day. With Offset 30 and Interval 120 at 09:10 (550
            ' minutes), the slots 30, 150, ..., 630 stop at 630, so the run is 10:30. Unlike the
            ' hourly path, this one raises no history message.
            While MinOptions <= 1440
                If MinOptions > CurrentMin Then
                    Exit While
                End If
                MinOptions += _Interval
            End While

            If MinOptions > 1440 Then
                _NextSchedule = New DateTime(curDate.Year, curDate.Month, curDate.Day, 0, 0, 0)
                _NextSchedule = _NextSchedule.AddDays(1)
                _NextSchedule = _NextSchedule.AddMinutes(_Offset)
                Console.WriteLine("JobID " & _JobID & " Schedule Reset, interval can't be inside the day")
            Else
                _NextSchedule = New DateTime(curDate.Year, curDate.Month, curDate.Day, curDate.Hour, curDate.Minute, 0).AddMinutes(MinOptions - CurrentMin)
            End If
            Console.WriteLine("JobID " & _JobID & " Next Run : " & _NextSchedule & " Offset=" & _Offset & " Interval=" & _Interval)
            Dim ts As TimeSpan = _NextSchedule.Subtract(DateTime.Now)


            Dim tsc As New System.Threading.TimerCallback(Sub() ScheduleTrigger_Event())
            _timer = New System.Threading.Timer(tsc, Nothing, CInt(ts.TotalMilliseconds), 0)
        Catch ex As Exception
            Console.WriteLine("JobID " & _JobID & " Error in Calculate_Day_Schedule" & ex.Message)
        End Try


    End Sub
    ''' <summary>
    ''' The timer calls this on a thread-pool thread, so ScheduleTrigger handlers run on that
    ''' thread, not on the one that called InitScheduler.
    ''' </summary>
    Private Sub ScheduleTrigger_Event()
        Try
            RaiseEvent ScheduleTrigger(_JobID)
        Catch ex As Exception
            Console.WriteLine("JobID " & _JobID & " Error in ScheduleTrigger " & ex.Message)
        End Try
        ' Handlers run first, and the next run is scheduled after they return or throw.
        CalculateTimer()

    End Sub
End Class
