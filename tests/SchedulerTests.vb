''' <summary>
''' Starts schedulers and reads back the Next Run time each one announces, either through its
''' history event or on the console. Checks that the time lies on the schedule's grid and within one
''' interval of now.
''' </summary>
Public Class SchedulerTests
    <Fact>
    Public Sub TimerScheduleAnnouncesTheFirstSlotAfterNowOnItsGrid()
        Dim Messages As New List(Of String)
        Dim Scheduler As New lornetra_live_Scheduler
        AddHandler Scheduler.AddHistoryMessage, Sub(JobID, Status, Message) Messages.Add(Message)
        Scheduler.InitScheduler(1, DataResolution.Timer, 15, 5)
        ' The single message is the announcement made when the scheduler starts.
        Dim NextRun = NextRunIn(Messages.Single())
        ' With a 15 minute grid and offset 5, runs fall on minutes 5, 20, 35 and 50.
        Assert.Equal(5, NextRun.Minute Mod 15)
        Assert.InRange(NextRun, DateTime.Now, DateTime.Now.AddMinutes(15))
    End Sub

    <Fact>
    Public Sub DayScheduleKeepsItsGridAndStartsTheNextDayAtMidnight()
        ' From 30 seconds into a minute on, rounding the minute of the day up would leave the grid.
        If DateTime.Now.Second < 30 Then Threading.Thread.Sleep((31 - DateTime.Now.Second) * 1000)
        Dim Output As New IO.StringWriter, Saved = Console.Out
        ' Day schedules announce on the console, which is captured here and restored in Finally.
        Console.SetOut(Output)
        Try
            Dim EveryTwoHours As New lornetra_live_Scheduler, OncePastTheDay As New lornetra_live_Scheduler
            EveryTwoHours.InitScheduler(1, DataResolution.Dage, 120, 30)
            ' An interval of 1441 minutes is longer than a day, so this schedule runs only at its
            ' offset, 00:30.
            OncePastTheDay.InitScheduler(2, DataResolution.Dage, 1441, 30)
        Finally
            Console.SetOut(Saved)
        End Try
        Dim Runs = Output.ToString().Split({vbLf}, StringSplitOptions.None).Where(Function(Line) Line.Contains("Next Run")).Select(AddressOf NextRunIn).ToList()
        ' Minute of the day mod 120 is 30, for example 00:30, 02:30 or 14:30.
        Assert.Equal(30, (Runs(0).Hour * 60 + Runs(0).Minute) Mod 120)
        Assert.InRange(Runs(0), DateTime.Now, DateTime.Now.AddMinutes(120))
        Dim HalfPastMidnight = DateTime.Today.AddMinutes(30)
        ' Half past midnight today, if it is still ahead; otherwise half past midnight tomorrow.
        Assert.Equal(If(HalfPastMidnight > DateTime.Now, HalfPastMidnight, HalfPastMidnight.AddDays(1)), Runs(1))
    End Sub
End Class
