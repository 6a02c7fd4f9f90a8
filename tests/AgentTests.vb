Imports LORSAZO.Model.Common
Imports Xunit

Public Class AgentTests
    Private Shared Function Job(ByVal id As Integer, ByVal enabled As Boolean, ByVal status As Integer, ByVal nextRun As Date, Optional ByVal running As Boolean = False) As String
        Return String.Format("<Job><JobId>{0}</JobId><JobCode>Job{0}</JobCode><IsEnabled>{1}</IsEnabled><StatusId>{2}</StatusId><NextRun>{3:s}</NextRun><IsRunning>{4}</IsRunning><IntervalMinutes>30</IntervalMinutes></Job>", id, enabled, status, nextRun, running)
    End Function

    Private Shared Function Jobs(ByVal run As AgentRun) As List(Of Job)
        ' This reads the agent's private Jobs field by reflection; it holds the list that
        ' GetJobsList fills.
        Return GetType(LORSAZOAgent).GetField("Jobs", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(run.Agent)
    End Function

    ''' <summary>Waits for the job's JobUpdate to reach the stand-in.</summary>
    Private Shared Function Saved(ByVal run As AgentRun, ByVal index As Integer) As DataRow
        ' The loop polls up to 100 times at 100 ms, about 10 seconds in all. The row is returned
        ' whether or not LastSuccessfullRun got filled, so a job that was never saved shows up as
        ' a failing assert in the test rather than here.
        Dim row As DataRow = run.Rows("Job")(index)
        For i = 1 To 100
            If row.Table.Columns.Contains("LastSuccessfullRun") AndAlso Not row.IsNull("LastSuccessfullRun") Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Return row
    End Function

    ''' <summary>Logs in and loads the jobs as OnStart does, then runs one timer tick.</summary>
    Private Shared Sub Tick(ByVal run As AgentRun)
        run.Run("Login")
        run.Run("GetJobsList")
        ' Calling OnTimer directly with Nothing for both arguments runs exactly one tick without
        ' waiting for the timer.
        run.Run("OnTimer", Nothing, Nothing)
    End Sub

    <Fact>
    Public Sub StartLogsInAndQueuesEnabledJobs()
        ' NextRun lies far ahead, so the started timer never runs these jobs.
        Using run As New AgentRun(Job(1, True, 1, #1/1/2999#) & Job(2, False, 1, #1/1/2999#))
            ' The String array is wrapped in an Object array so that Run's ParamArray passes it as
            ' OnStart's single argument. Unwrapped, it would be taken as the argument list itself.
            run.Run("OnStart", New Object() {New String() {}})
            Assert.Contains("LORSAZO Agent started", run.Log())
            Assert.Contains("Logged in successfully", run.Log())
            Assert.Contains("Job: Job1 is in queue.", run.Log())
            Assert.DoesNotContain("Job2", run.Log())
        End Using
    End Sub

    <Fact>
    Public Sub TickRunsDueJobAndSavesItsNextRun()
        Using run As New AgentRun(Job(1, True, 1, Now.AddMinutes(-1)))
            Dim before As Date = Now.AddSeconds(-1)
            Tick(run)
            Dim row As DataRow = Saved(run, 0)
            Assert.InRange(CDate(row("LastSuccessfullRun")), before, Now)
            ' If the run saved 10:00:00 as LastSuccessfullRun, NextRun must be 10:30:00, thirty
            ' minutes later. Both values went through the "s" format, which drops fractions of a
            ' second, so they compare exactly.
            Assert.Equal(CDate(row("LastSuccessfullRun")).AddMinutes(30), CDate(row("NextRun")))
            ' Save writes every property with Convert.ToString, so the flag is stored as the text
            ' "False".
            Assert.Equal("False", row("IsRunning"))
        End Using
    End Sub

    <Fact>
    Public Sub TickSkipsJobsNotDueNotEnabledOrRunning()
        Dim past As Date = Now.AddMinutes(-1)
        ' Job 1 is not due for an hour, job 2 has StatusId 0, and job 3 is already running. Only
        ' job 4 is both due and free to start.
        Using run As New AgentRun(Job(1, True, 1, Now.AddHours(1)) & Job(2, True, 0, past) & Job(3, True, 1, past, True) & Job(4, True, 1, past))
            Tick(run)
            ' A StartRun later than Date.MinValue marks a job that the tick started.
            Assert.Equal({False, False, False, True}, Jobs(run).Select(Function(j) j.StartRun > Date.MinValue))
            ' This waits for job 4's JobUpdate before End Using closes the host.
            Saved(run, 3)
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordLogsTheRefusalAndRunsNothing()
        ' The password "wrong" goes into Settings.xml, so Authenticate finds no matching User row
        ' and answers RetNo 1001.
        Using run As New AgentRun("", "wrong")
            run.Run("OnStart", New Object() {New String() {}})
            Assert.Contains("| CORE | 1001: Invalid user name or password", run.Log())
            Assert.DoesNotContain("Logged in successfully", run.Log())
        End Using
    End Sub

    <Fact>
    Public Sub LicenceWarningOnlyWithOneToThreeDaysLeft()
        Using run As New AgentRun("")
            For Each days In {1, 3, 4}
                run.Rows("User")(0)("LicenseExpiryDays") = days
                Assert.True(run.Run("Login"))
            Next
            Assert.Contains("This software will expire after 1 days!", run.Log())
            Assert.Contains("This software will expire after 3 days!", run.Log())
            Assert.DoesNotContain("after 4 days", run.Log())
        End Using
    End Sub
End Class
