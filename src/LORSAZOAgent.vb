' Runs as a Windows service that logs in to a remote WCF service, loads the enabled scheduled jobs
' and checks them once a minute. OnStart calls Login, which sets the shared service URL and
' CurrentUser, then GetJobsList fills Jobs and starts a timer. On each tick, every due and idle
' job goes to a BackgroundWorker. The worker picks a method by job code, and each of these methods
' opens its own service provider; the completion handler then computes the next run and saves the
' job back. Failures are caught per method and written to a text log beside the executable, so one
' failing job does not stop the others.
Imports System.ServiceProcess
Imports System.Threading
Imports LORSAZO.Model.Utility
Imports System.IO
Imports LORSAZO.SAgent.WCFReference
Imports LORSAZO.WCFInterface
Imports LORSAZO.Model.Common

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class LORSAZOAgent
    Inherits System.ServiceProcess.ServiceBase
    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Enabled jobs loaded once at start. The timer thread reads them while workers update the same
    ''' Job objects, and IsRunning is what keeps a job from being started twice.
    ''' </summary>
    Private Jobs As List(Of Job)
    Private LogLock As New Object
    ''' <summary>
    ''' Removing the exe name leaves the folder with its trailing separator. Settings.xml and the
    ''' log file are resolved from it, which works only while the file is named exactly
    ''' LORSAZO.SAgent.exe.
    ''' </summary>
    Dim AppPath As String = System.Reflection.Assembly.GetExecutingAssembly().Location.Replace("LORSAZO.SAgent.exe", "")
    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ''' <summary>
    ''' The main entry point for the process
    ''' </summary>
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New LORSAZOAgent}

        ' Run blocks and hands control to the service control manager, which then calls OnStart
        ' and OnStop on the service objects.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'LORSAZOAgent
        '
        Me.ServiceName = "Service1"

    End Sub
    ''' <summary>
    ''' Runs one job. The adhoc flag takes priority over the code, so an adhoc job always prepares
    ''' report emails. A code not listed here does nothing, yet the completion handler still records
    ''' it as a run.
    ''' </summary>
    Private Sub ExecuteJob(ByVal JobCode As String, ByVal JobId As Integer, ByVal ForAdhoc As Boolean)
        If ForAdhoc Then
            PrepareAdhocReport(JobId)
        Else
            Select Case JobCode
                Case "DBBackup"
                    DBBackup()
                Case "EmailSender"
                    ' EmailSender(1) and EmailSender(2) differ only in which email setting row and
                    ' queue they use.
                    EmailSender(1)
                Case "EmailSender2"
                    EmailSender(2)
                Case "EmployeeBirthday"
                    EmployeeBirthday()
                Case "NotificationEmails"
                    SendNotifications()
                Case "DailyJobs"
                    DailyJobs()
                Case "PunchMigration"
                    MigratePunches()
                Case "RecurringInvoices"
                    RecurringInvoices()
            End Select
        End If
    End Sub
    ''' <summary>
    ''' For each adhoc report scheduled under this job, runs the report once per user with access to
    ''' it, as that user's company and user, and queues the HTML table as an email. The query runs
    ''' before the address check, so a user with a malformed address still costs one execution but
    ''' gets no email.
    ''' </summary>
    Private Sub PrepareAdhocReport(ByVal JobId As Integer)
        Try
            'list all adhoc reports for this job id
            'prepare email for each recepient
            Using wcf As New WCFServiceProvider
                Dim adhocs As List(Of Model.Common.Adhoc) = wcf.channel.AdhocListScheduled(JobId)
                Dim eml As New Model.Common.Email
                Dim Html As String
                Dim dt As Data.DataTable
                For Each adhoc In adhocs
                    Dim lst As List(Of Model.Common.User) = wcf.channel.AccessorsUsersList("coAdhoc", adhoc.AdhocId)
                    For Each usr In lst
                        dt = wcf.channel.AdhocExecute(adhoc.AdhocId, usr.CompanyId, usr.UserId, Today, Today, Today, -1, -1, -1, -1)
                        Html = adhoc.ConvertDataTableToHtml(dt)
                        If Model.Common.Expressions.IsEmailFormat(usr.Email) Then
                            eml.EmailTo = usr.Email
                            eml.Subject = adhoc.AdhocName
                            eml.Body = Html
                            ' PreparedBy comes from the account logged in at start, so every email
                            ' queued by this agent carries that account's id.
                            eml.PreparedBy = CurrentUser.UserId
                            eml.WithEmailTemplate = True
                            eml.RecepientName = String.Format("{0} {1}", usr.TitleName, usr.DisplayName)
                            wcf.channel.EmailPrepare(eml)
                        End If
                    Next

                Next
            End Using
        Catch ex As Exception
            AddLog(ex.Message, "CORE")
        End Try
    End Sub
    ''' <summary>
    ''' RecurringInvoices, DailyJobs and DBBackup each make a single service call and log only an
    ''' exception raised by it.
    ''' </summary>
    Private Sub RecurringInvoices()
        Try
            Using wcf As New WCFServiceProvider
                wcf.channel.InvoiceRecurring()
            End Using
        Catch ex As Exception
            AddLog(ex.Message, "CORE")
        End Try
    End Sub
    ''' <summary>
    ''' Sends the queued emails for one email setting. A missing setting row sends nothing.
    ''' Otherwise the queue is fetched with that row's Attempts and SendCount, and each email is
    ''' sent through the same setting.
    ''' </summary>
    Private Sub EmailSender(ByVal EmailSettingId As Integer)
        Try
            Using wcf As New WCFServiceProvider
                Dim esrow As EmailSetting = wcf.channel.EmailSettingRow(EmailSettingId)
                If esrow IsNot Nothing Then
                    Dim lst As List(Of Email) = wcf.channel.EmailQueue(EmailSettingId, esrow.Attempts, esrow.SendCount, False)
                    For Each es In lst
                        wcf.channel.SendEmail(es, esrow)
                    Next
                End If
            End Using
        Catch ex As Exception
            AddLog(ex.Message, "CORE")
        End Try
    End Sub
    Private Sub DailyJobs()
        Try
            Using wcf As New WCFServiceProvider
                wcf.channel.JobDaily()
            End Using
        Catch ex As Exception
            AddLog(ex.Message, "CORE")
        End Try
    End Sub
    Private Sub DBBackup()
        Try
            Using wcf As New WCFServiceProvider
                wcf.channel.DBBackup()
            End Using
        Catch ex As Exception
            AddLog(ex.Message, "CORE")
        End Try
    End Sub
    ''' <summary>
    ''' Queues one greeting per returned employee with a valid address. The template is fetched and
    ''' filled once, so every recipient gets the same body and only the subject carries the name.
    ''' With an empty list, no template is fetched.
    ''' </summary>
    Private Sub EmployeeBirthday()
        Try
            Using wcf As New WCFServiceProvider
                Dim lst As List(Of Model.HR.EmployeeMini) = wcf.channel.EmployeeBirthday()
                If lst.Count > 0 Then
                    Dim Html As String = wcf.channel.EmailTemplate(EmailTemplateEnum.BirthdayGreeting)
                    ' The image sits beside the service file, for example ".../LORSAZOService.svc"
                    ' becomes ".../images/hbd.png".
                    Dim img As String = WCFServiceURL.Replace("LORSAZOService.svc", "images/hbd.png")
                    ' Substitutes the placeholder token in the template with the image URL derived
                    ' above.
                    Html = Html.Replace("@#$HBDIMAGEURL", img)
                    Dim eml As New Model.Common.Email
                    For Each e In lst
                        If Model.Common.Expressions.IsEmailFormat(e.Email) Then
                            eml.EmailTo = e.Email
                            eml.Subject = "Happy Birthday ♥" & e.EmployeeName & "♥"
                            eml.Body = Html
                            eml.PreparedBy = CurrentUser.UserId
                            eml.WithEmailTemplate = False
                            eml.RecepientName = ""
                            wcf.channel.EmailPrepare(eml)
                        End If
                    Next
                End If
            End Using
        Catch ex As Exception
            AddLog(ex.Message, "CORE")
        End Try
    End Sub
    ''' <summary>
    ''' Sends one summary email per user by grouping consecutive notifications with the same UserId,
    ''' so the list must arrive ordered by user. For user ids 5, 5, 7, the change to 7 flushes an
    ''' email with the two items for 5, and the block after the loop sends the remaining one for 7.
    ''' If a user's entries are not adjacent, that user gets more than one email.
    ''' </summary>
    Private Sub SendNotifications()
        Dim notifs As List(Of Notification)
        Dim lstNotfs As New List(Of Notification)
        Dim lastUserId As Integer = -1
        Dim eml As Email
        ' The subject carries today's date and is shared by every email in this run.
        Dim subject As String = String.Format("Notifications [{0}]", Format(Today, "dd-MMM-yyyy"))
        Try
            Using wcf As New WCFServiceProvider
                notifs = wcf.channel.NotificationEmails(Nothing)
                For Each e In notifs
                    ' The first entry seeds lastUserId, so it does not trigger a flush of the
                    ' still empty list.
                    If lastUserId = -1 Then lastUserId = e.UserId
                    If lastUserId <> e.UserId Then
                        eml = New Email With {.EmailTo = lstNotfs(0).Email, .Subject = subject, .PreparedBy = CurrentUser.UserId, .WithEmailTemplate = True, .RecepientName = String.Format("{0} {1}", lstNotfs(0).UserTitleName, lstNotfs(0).UserDisplayName)}
                        eml.Body = NotificationEmailBody(lstNotfs)
                        wcf.channel.EmailPrepare(eml)
                        lstNotfs.Clear()
                        lastUserId = e.UserId
                    End If
                    ' The current entry is added after any flush, so it starts the next user's
                    ' group.
                    lstNotfs.Add(e)
                Next
                ' Flushes the last group, which the loop itself never sends; an empty result sends
                ' nothing.
                If lstNotfs.Count > 0 Then
                    eml = New Email With {.EmailTo = lstNotfs(0).Email, .Subject = subject, .PreparedBy = CurrentUser.UserId, .WithEmailTemplate = True, .RecepientName = String.Format("{0} {1}", lstNotfs(0).UserTitleName, lstNotfs(0).UserDisplayName)}
                    eml.Body = NotificationEmailBody(lstNotfs)
                    wcf.channel.EmailPrepare(eml)
                End If
            End Using
        Catch ex As Exception
            AddLog(ex.Message, "CORE")
        End Try
    End Sub
    ''' <summary>
    ''' Converts a packed ARGB integer to an HTML colour string. ToHtml writes only the red, green
    ''' and blue parts, so the alpha part is dropped.
    ''' </summary>
    Private Function IntToHexColor(ByVal i As Integer)
        Return System.Drawing.ColorTranslator.ToHtml(System.Drawing.Color.FromArgb(i))
    End Function
    ''' <summary>
    ''' Builds the HTML body as a numbered list starting at 1, with each number on a background of
    ''' the notification's colour. Three notifications appear as 1-, 2- and 3-.
    ''' </summary>
    Private Function NotificationEmailBody(ByVal lst As List(Of Notification)) As String
        Dim sb As New Text.StringBuilder
        sb.Append("<b>Here is a summary of your daily notifications:</b><br/><br/>")
        Dim c As Integer = 0
        For Each n In lst
            c = c + 1
            sb.Append(String.Format("<span style='background:{0}'>{1}-</span> {2}<br/>", IntToHexColor(n.Color), c, n.Description))
        Next
        Return sb.ToString
    End Function
    Private Sub TestJob()
        Dim c As Integer = 0
        Dim per As Integer = 0
        For per = 0 To 5
            Thread.Sleep(1000)
            c = c + 20
            If c = 100 Then Exit For
        Next
    End Sub
    ''' <summary>
    ''' Reads the connection settings, authenticates and stores the result in the shared
    ''' CurrentUser, which every later provider and job reads. Returns True only when the server
    ''' reports success; a failed authentication logs its return number and message.
    ''' </summary>
    Private Function Login() As Boolean
        Try
            ' The provider constructor reads this shared URL, so it must be set before the first
            ' WCFServiceProvider is created. Settings.xml holds only the base address, because
            ' "/LORSAZOService.svc" is appended here.
            WCFServiceURL = GetSettingsValue("WCFServiceURL") & "/LORSAZOService.svc"
            Dim usr As String = GetSettingsValue("Username")
            Dim pwd As String = GetSettingsValue("Password")

            Using wcf As New WCFServiceProvider
                Dim ip As String = General.GetIPAddress()
                ' On first login this provider is created while CurrentUser is still unset, so it
                ' carries no ticket header. Later providers add the ticket from the user returned
                ' here.
                CurrentUser = wcf.channel.Authenticate(usr, pwd, 1, ip, "CLIENT_APP_CODE", "", True, 1)
            End Using

            If CurrentUser.RetInfo.IsSuccessfull Then
                ' Warns only in the last three days: a value of 2 logs, while 0, a negative value,
                ' or 4 and more do not.
                If CurrentUser.LicenseExpiryDays <= 3 AndAlso CurrentUser.LicenseExpiryDays > 0 Then
                    AddLog(String.Format("This software will expire after {0} days!", CurrentUser.LicenseExpiryDays), "CORE")
                End If
                Return True
            Else
                AddLog(CurrentUser.RetInfo.RetNo & ": " & CurrentUser.RetInfo.RetMessage, "CORE")
                Return False
            End If
        Catch ex As Exception
            AddLog("Login failed: " & ex.Message, 1)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Reads Settings.xml again on every call and returns the named column from the first row of
    ''' the coSettings table. Unknown keys and any read or lookup failure return an empty string, so
    ''' Login then builds a URL from only the service file name.
    ''' </summary>
    Public Function GetSettingsValue(ByVal Key As String) As String
        Using ds As New DataSet
            Try
                ds.ReadXml(AppPath & "Settings.xml")
                Select Case Key
                    Case "WCFServiceURL"
                        Return ds.Tables("coSettings").Rows(0)("WCFServiceURL")
                    Case "Username"
                        Return ds.Tables("coSettings").Rows(0)("Username")
                    Case "Password"
                        Return ds.Tables("coSettings").Rows(0)("Password")
                    Case Else
                        Return ""
                End Select
            Catch ex As Exception
                AddLog(ex.Message, "CORE")
                Return ""
            End Try

        End Using
    End Function
    ''' <summary>
    ''' Replaces Jobs with the server's list filtered to IsEnabled and logs each queued job code.
    ''' OnTimer also checks StatusId, so both conditions decide whether a job runs.
    ''' </summary>
    Private Sub GetJobsList()
        Try
            Using wcf As New WCFServiceProvider
                Jobs = wcf.channel.JobList(False)
                Jobs = Jobs.Where(Function(x) x.IsEnabled).ToList
            End Using
            For Each jb In Jobs
                AddLog(String.Format("Job: {0} is in queue.", jb.JobCode), "CORE")
            Next

        Catch ex As Exception
            AddLog(ex.Message, "CORE")
        End Try

    End Sub
    ''' <summary>
    ''' Writes the job's updated run times and state back to the server. A failure is only logged,
    ''' so the in-memory values still govern the following ticks.
    ''' </summary>
    Private Sub SaveJob(ByVal jb As Job)
        Try
            Using wcf As New WCFServiceProvider
                wcf.channel.JobUpdate(jb)
            End Using
        Catch ex As Exception
            AddLog(ex.Message, "CORE")
        End Try
    End Sub
    ''' <summary>
    ''' If login fails, no timer is started, so the service keeps running but does no work until it
    ''' is restarted.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        AddLog("LORSAZO Agent started", "CORE")
        If Login() Then
            AddLog("Logged in successfully", "CORE")
            GetJobsList()
            Dim tmr As New System.Timers.Timer
            ' The interval is in milliseconds, so jobs are checked once a minute. A job runs at
            ' the first tick at or after its NextRun, so it may start up to a minute late.
            tmr.Interval = 60000
            AddHandler tmr.Elapsed, AddressOf OnTimer
            tmr.Start()
        End If
    End Sub

    Protected Overrides Sub OnStop()
        AddLog("LORSAZO Agent Stopped", "CORE")

    End Sub
    ''' <summary>
    ''' Only jobs that are idle, have enabled status and are due are started. RunJob returns at
    ''' once, so one tick can start several jobs in parallel.
    ''' </summary>
    Private Sub OnTimer(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Try
            If CurrentUser IsNot Nothing Then
                For Each jb In Jobs
                    If Not jb.IsRunning AndAlso jb.StatusId = JobStatus.Enabled AndAlso Now >= jb.NextRun Then
                        RunJob(jb)
                    End If
                Next
            End If

        Catch ex As Exception
            AddLog(ex.Message, "CORE")
        End Try
    End Sub
    Private Sub RunJob(ByVal jb As Job)
        Try
            If Not IsNothing(CurrentUser) Then
                ' IsRunning and StartRun are set here, before the worker starts, so the next tick
                ' skips this job while its work is still pending.
                jb.IsRunning = True
                jb.StartRun = Now
                Dim bw As New System.ComponentModel.BackgroundWorker()
                AddHandler bw.DoWork, AddressOf BackgroundWorker_DoWork
                AddHandler bw.RunWorkerCompleted, AddressOf BackgroundWorker_RunWorkerCompleted
                ' The job itself is the worker argument and flows on to the completion handler.
                bw.RunWorkerAsync(jb)
            End If
        Catch ex As Exception
            AddLog(ex.Message, "CORE")
        End Try
    End Sub
    Private Sub BackgroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            Dim jb As Job = CType(e.Argument, Job)
            ' Result is set before the work runs, so the completion handler receives the job even
            ' when ExecuteJob raises, which is also caught here.
            e.Result = jb
            ExecuteJob(jb.JobCode, jb.JobId, jb.ForAdhoc)
        Catch ex As Exception
            AddLog(ex.Message, "CORE")
        End Try

    End Sub
    ''' <summary>
    ''' Marks the job finished. The start time becomes the last run, and the next run is computed
    ''' from it, not from the finish time: a job that started at 10:00 and took five minutes is
    ''' scheduled from 10:00. The job counts as run whether or not its method logged an error.
    ''' </summary>
    Private Sub BackgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        Try
            Dim jb As Job = CType(e.Result, Job)
            jb.LastSuccessfullRun = jb.StartRun
            jb.NextRun = jb.NextScheduleDateTime(jb.LastSuccessfullRun)
            jb.IsRunning = False
            SaveJob(jb)
        Catch ex As Exception
            AddLog(ex.Message, "CORE")
        End Try
    End Sub
    ''' <summary>
    ''' Appends one line of the form time | job name | message to the log file beside the
    ''' executable. The time uses a 12-hour clock with AM or PM.
    ''' </summary>
    Public Sub AddLog(ByVal Msg As String, Optional JobName As String = "CORE")
        Dim s As String = String.Format("{0} | {1} | {2}{3}", Format(Now, "dd-MMM-yyyy hh:mm:ss tt"), JobName, Msg, vbCrLf)
        ' Jobs run on separate worker threads, so writes are taken one at a time.
        SyncLock LogLock
            System.IO.File.AppendAllText(AppPath & "LORSAZOAgentLog.txt", s)
        End SyncLock
    End Sub
    ''' <summary>
    ''' Interprets the server's return value. -1 means the punches could not be read and mes holds
    ''' the server's message, and 0 means nothing new. Any other value is logged as a count, so 12
    ''' logs "12 Punch(s) migrated successfully".
    ''' </summary>
    Public Sub MigratePunches()
        Try
            Dim res As Integer
            Dim mes As String = ""
            Using wcf As New WCFServiceProvider
                res = wcf.channel.MigratePunches(mes)
            End Using
            Select Case res
                Case -1
                    AddLog(String.Format("Could not retrieve punches from database: {0}", mes), "MigratePunches")
                Case 0
                    AddLog("Could not find any new punches!", "MigratePunches")
                Case Else
                    AddLog(String.Format("{0} Punch(s) migrated successfully", res), "MigratePunches")
            End Select

        Catch ex As Exception
            AddLog(ex.Message, "CORE")
        End Try
    End Sub
End Class
