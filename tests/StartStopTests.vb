Imports System.Threading
Imports Xunit

Public Class StartStopTests

    <Fact>
    Public Sub StartRunsTheFirstCycleThenTheTimerRepeatsItEveryInterval()
        Using Run As New ServiceRun(IntervalSeconds:=5)
            Run.Start()
            Run.WaitFor("800 Existing Timer1 sub routine")
            Dim FirstCycleEnd As DateTime = DateTime.Now
            Dim Trace As String = Run.WaitFor("400 Timer1 routine starts", 2)
            ' The interval is 5 seconds, so the next start should come about 5 seconds after the
            ' first cycle ends; the 4 to 7 window leaves room for timer jitter and for the time
            ' WaitFor takes to notice the line.
            Assert.InRange((DateTime.Now - FirstCycleEnd).TotalSeconds, 4.0, 7.0)

            Dim Position As Integer = 0
            ' The expected lines give the order within one cycle: registry key read, interval,
            ' timer start, then ScheduleEmail, EmailJob and UploadMsg, then the exit line. The
            ' list closes with the next cycle's start.
            For Each Line As String In {"100 Finish read WMSRegistryKey.  WMSRegistryKey value = WMS", "AE INTERVAL in second = 5", "300 Start Timer1 routine",
                                        "400 Timer1 routine starts", "700 ScheduleEmail start.", "799 ScheduleEmail success.", "600 EmailJob start.",
                                        "699 EmailJob success.", "500 UploadMsg start.", "599 UploadMsg success.", "800 Existing Timer1 sub routine",
                                        "400 Timer1 routine starts"}
                ' Searching from the last match's position means each line must appear at or after
                ' the one before it. The final "400" line is searched from the "800" match, so
                ' only the second cycle's start can satisfy it.
                Position = Trace.IndexOf(Line, Position)
                Assert.True(Position >= 0, "Out of order or missing: " & Line)
            Next
            ' Failure traces in these tests begin with "XXX", so none may appear in a normal run.
            Assert.DoesNotContain("XXX", Trace)
            ' Each connection goes back to the pool, so two cycles hold one.
            Assert.Equal(1, ServiceRun.DatabaseConnections())
        End Using
    End Sub

    <Fact>
    Public Sub StopThroughTheLockFileTracesServerStoppedAndEndsTheProcess()
        Using Run As New ServiceRun()
            Run.Start()
            Run.WaitFor("800 Existing Timer1 sub routine")
            ' Stop goes through the lock file, and the next assert needs the process to have ended
            ' by the time it returns.
            Run.Stop()
            Assert.True(Run.Exited)
            Assert.Contains("---------------- SERVER STOPPED. ------------", Run.Trace())
        End Using
    End Sub

    <Fact>
    Public Sub StopDuringTheFirstCycleTracesServerStopped()
        Using Run As New ServiceRun()
            ' A due schedule keeps the first cycle in ScheduleEmail's 3-second pause.
            ServiceRun.Db("INSERT INTO email_schedule VALUES ('A', 'Stock Report', now() - interval '1 hour', interval '1 day', '')")
            Run.Start()
            ' Waiting for this step stops the service in the middle of ScheduleEmail, before the
            ' cycle ends.
            Run.WaitFor("712 - ScheduleEmail Get_Report_Procedure")
            Run.Stop()
            Dim Trace As String = Run.Trace()
            Assert.Contains("---------------- SERVER STOPPED. ------------", Trace)
            ' The cycle never reaches its exit line, so the stop cut it short.
            Assert.DoesNotContain("800 Existing", Trace)
        End Using
    End Sub

    <Fact>
    Public Sub MissingDescriptionLogsAndDoesNothingMore()
        Using Run As New ServiceRun(WithDescription:=False)
            Run.Start()
            Run.WaitFor("XXX WMSRegistryKey missing. Service stops immediately!!")
            ' The four-second wait gives the service time to trace any later step before the test
            ' checks that nothing more was traced.
            Thread.Sleep(4000)
            Dim Trace As String = Run.Trace()
            Assert.DoesNotContain("100 Finish", Trace)
            Assert.DoesNotContain("400 Timer1", Trace)
        End Using
    End Sub

    <Fact>
    Public Sub BlankSmtpServerRunsNoCycle()
        Using Run As New ServiceRun()
            ' A blank SMTP server value must stop the service before any timer cycle begins.
            ServiceRun.Db("UPDATE system_config SET cfg_value = '' WHERE cfg_code = 'EMAIL_SMTP_SERVER'")
            Run.Start()
            Run.WaitFor("XXX FAILS - No SMTP Server defined. Service Stop immediately")
            Thread.Sleep(4000)
            Assert.DoesNotContain("400 Timer1", Run.Trace())
        End Using
    End Sub

End Class
