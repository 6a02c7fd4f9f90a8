' STAND-IN: not the LORSAZO WCF service, which cannot be had here. A small host of its contract
' on this machine, for the agent's runs and tests. Its data lives in one XML file (a DataSet, one
' table per kind of row); each call it takes prints one line of what it did to standard output.
Imports System.Globalization
Imports System.IO
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports LORSAZO.Model.Common
Imports LORSAZO.Model.HR
Imports LORSAZO.WCFInterface

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
Public Class StandInService
    Implements ISCOBALService

    Public ReadOnly Data As New DataSet
    Private ReadOnly DataFile As String
    Private ReadOnly Tickets As New HashSet(Of String)

    ''' <summary>Usage: LORSAZO.StandIn.exe data.xml [base address]</summary>
    Public Shared Sub Main(ByVal args() As String)
        ' The default is the base address of src/Settings.xml.
        Dim baseAddress As String = If(args.Length > 1, args(1), "http://localhost:8731/LORSAZO")
        Start(args(0), baseAddress)
        Console.WriteLine("Stand-in listening at {0}/LORSAZOService.svc", baseAddress)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Shared Function Start(ByVal dataFile As String, ByVal baseAddress As String) As ServiceHost
        Dim host As New ServiceHost(New StandInService(dataFile), New Uri(baseAddress))
        host.AddServiceEndpoint(GetType(ISCOBALService), New BasicHttpBinding() With {.MaxReceivedMessageSize = Integer.MaxValue}, "LORSAZOService.svc")
        host.Open()
        Return host
    End Function

    Public Sub New(ByVal dataFile As String)
        Me.DataFile = Path.GetFullPath(dataFile)
        Data.ReadXml(Me.DataFile)
    End Sub

    ''' <summary>Checks the headers the agent's provider sends, and prints one line of the call.</summary>
    Private Sub Take(ByVal line As String, Optional ByVal needsTicket As Boolean = True)
        Dim headers As MessageHeaders = OperationContext.Current.IncomingMessageHeaders
        If headers.FindHeader("ClientAppCode", "") < 0 OrElse headers.GetHeader(Of String)("ClientAppCode", "") <> "CLIENT_APP_CODE" Then
            Throw New FaultException("Missing or wrong ClientAppCode header")
        End If
        If needsTicket AndAlso (headers.FindHeader("TicketNo", "") < 0 OrElse Not Tickets.Contains(headers.GetHeader(Of String)("TicketNo", ""))) Then
            Throw New FaultException("Missing or unknown TicketNo header")
        End If
        Console.WriteLine(line)
    End Sub

    Private Function Rows(ByVal table As String, Optional ByVal where As Func(Of DataRow, Boolean) = Nothing) As List(Of DataRow)
        If Not Data.Tables.Contains(table) Then Return New List(Of DataRow)
        Return Data.Tables(table).Rows.Cast(Of DataRow)().Where(Function(r) where Is Nothing OrElse where(r)).ToList()
    End Function

    ''' <summary>A model object from a row: each property takes the column of its name, if any.</summary>
    Private Shared Function Load(Of T As New)(ByVal row As DataRow) As T
        Dim o As New T
        For Each p In GetType(T).GetProperties()
            If row.Table.Columns.Contains(p.Name) AndAlso Not row.IsNull(p.Name) Then
                p.SetValue(o, Convert.ChangeType(row(p.Name), p.PropertyType, CultureInfo.InvariantCulture))
            End If
        Next
        Return o
    End Function

    ''' <summary>Writes each property of o into the row's column of its name, adding the column if missing.</summary>
    Private Shared Sub Save(ByVal o As Object, ByVal row As DataRow)
        For Each p In o.GetType().GetProperties()
            If Not row.Table.Columns.Contains(p.Name) Then row.Table.Columns.Add(p.Name)
            Dim v As Object = p.GetValue(o)
            row(p.Name) = If(TypeOf v Is Date, CDate(v).ToString("s"), Convert.ToString(v, CultureInfo.InvariantCulture))
        Next
    End Sub

    ''' <summary>The model objects of the table's rows that pass the filter.</summary>
    Private Function List(Of T As New)(ByVal table As String, Optional ByVal where As Func(Of DataRow, Boolean) = Nothing) As List(Of T)
        Return Rows(table, where).Select(Function(r) Load(Of T)(r)).ToList()
    End Function

    Private Function NewRow(ByVal table As String) As DataRow
        If Not Data.Tables.Contains(table) Then Data.Tables.Add(table)
        Dim row As DataRow = Data.Tables(table).NewRow()
        Data.Tables(table).Rows.Add(row)
        Return row
    End Function

    Public Function Authenticate(UserName As String, Password As String, ApplicationId As Integer, IPAddress As String, ClientAppCode As String, MachineName As String, IsService As Boolean, LanguageId As Integer) As User Implements ISCOBALService.Authenticate
        Dim row = Rows("User", Function(r) r("UserName").Equals(UserName) AndAlso r("Password").Equals(Password)).FirstOrDefault()
        Dim usr As New User
        If row Is Nothing Then
            usr.RetInfo = New ReturnInfo With {.RetNo = 1001, .RetMessage = "Invalid user name or password"}
        Else
            usr = Load(Of User)(row)
            If usr.LicenseExpiryDays <= 0 Then
                usr.RetInfo = New ReturnInfo With {.RetNo = 1002, .RetMessage = "The licence has expired"}
            Else
                usr.TicketNo = Guid.NewGuid().ToString()
                usr.SessionId = Tickets.Count + 1
                usr.RetInfo = New ReturnInfo With {.IsSuccessfull = True}
            End If
        End If
        Take(String.Format("Authenticate {0} from {1}: {2}", UserName, IPAddress, If(usr.RetInfo.IsSuccessfull, "ticket " & usr.TicketNo, usr.RetInfo.RetMessage)), False)
        If usr.RetInfo.IsSuccessfull Then Tickets.Add(usr.TicketNo)
        Return usr
    End Function

    Public Function JobList(EnabledOnly As Boolean) As List(Of Job) Implements ISCOBALService.JobList
        Dim jobs = List(Of Job)("Job").Where(Function(j) j.IsEnabled OrElse Not EnabledOnly).ToList()
        Take(String.Format("JobList: {0} job(s)", jobs.Count))
        Return jobs
    End Function

    Public Sub JobUpdate(Job As Job) Implements ISCOBALService.JobUpdate
        Take(String.Format("JobUpdate {0}: LastSuccessfullRun {1:s}, NextRun {2:s}", Job.JobCode, Job.LastSuccessfullRun, Job.NextRun))
        Save(Job, If(Rows("Job", Function(r) r("JobId") = Job.JobId).FirstOrDefault(), NewRow("Job")))
    End Sub

    Public Function EmailSettingRow(EmailSettingId As Integer) As EmailSetting Implements ISCOBALService.EmailSettingRow
        Dim setting = List(Of EmailSetting)("EmailSetting", Function(r) r("EmailSettingId") = EmailSettingId).FirstOrDefault()
        Take(String.Format("EmailSettingRow {0}: {1}", EmailSettingId, If(setting Is Nothing, "none", "found")))
        Return setting
    End Function

    ''' <summary>QueuedEmail rows keep the stand-in's own bookkeeping: EmailSettingId, Tries and Sent.</summary>
    Public Function EmailQueue(EmailSettingId As Integer, Attempts As Integer, SendCount As Integer, IncludeSent As Boolean) As List(Of Email) Implements ISCOBALService.EmailQueue
        Dim queue = List(Of Email)("QueuedEmail", Function(r) r("EmailSettingId") = EmailSettingId AndAlso (IncludeSent OrElse Not CBool(r("Sent"))) AndAlso r("Tries") < Attempts).Take(SendCount).ToList()
        Take(String.Format("EmailQueue {0}: {1} e-mail(s)", EmailSettingId, queue.Count))
        Return queue
    End Function

    ''' <summary>There is no mail server here: the first unsent queued e-mail like this one counts as sent.</summary>
    Public Sub SendEmail(Email As Email, Setting As EmailSetting) Implements ISCOBALService.SendEmail
        Dim row = Rows("QueuedEmail", Function(r) Not CBool(r("Sent")) AndAlso r("EmailTo") = Email.EmailTo AndAlso r("Subject") = Email.Subject AndAlso r("Body") = Email.Body).FirstOrDefault()
        Take(String.Format("SendEmail to {0}: {1}", Email.EmailTo, Email.Subject))
        If row IsNot Nothing Then
            row("Tries") = row("Tries") + 1
            row("Sent") = "true"
        End If
    End Sub

    ''' <summary>Queues the e-mail under e-mail setting 1.</summary>
    Public Sub EmailPrepare(Email As Email) Implements ISCOBALService.EmailPrepare
        Take(String.Format("EmailPrepare to {0}: {1} | {2} | WithEmailTemplate {3} | {4}", Email.EmailTo, Email.Subject, Email.RecepientName, Email.WithEmailTemplate, Email.Body))
        Dim row = NewRow("QueuedEmail")
        Save(Email, row)
        Save(New With {.EmailSettingId = 1, .Tries = 0, .Sent = False}, row)
    End Sub

    Public Function EmployeeBirthday() As List(Of EmployeeMini) Implements ISCOBALService.EmployeeBirthday
        Dim lst = List(Of EmployeeMini)("Employee", Function(r) CDate(r("DateOfBirth")).ToString("MMdd") = Today.ToString("MMdd"))
        Take(String.Format("EmployeeBirthday: {0} employee(s)", lst.Count))
        Return lst
    End Function

    Public Function EmailTemplate(Template As EmailTemplateEnum) As String Implements ISCOBALService.EmailTemplate
        Take("EmailTemplate " & Template.ToString())
        Return Rows("EmailTemplate", Function(r) r("Template") = Template.ToString()).Select(Function(r) CStr(r("Text"))).FirstOrDefault()
    End Function

    Public Function NotificationEmails(UserId As Integer?) As List(Of Notification) Implements ISCOBALService.NotificationEmails
        Dim lst = List(Of Notification)("Notification", Function(r) Not UserId.HasValue OrElse r("UserId") = UserId.Value)
        Take(String.Format("NotificationEmails: {0} notification(s)", lst.Count))
        Return lst
    End Function

    Public Function AdhocListScheduled(JobId As Integer) As List(Of Adhoc) Implements ISCOBALService.AdhocListScheduled
        Dim lst = List(Of Adhoc)("Adhoc", Function(r) r("JobId") = JobId)
        Take(String.Format("AdhocListScheduled {0}: {1} report(s)", JobId, lst.Count))
        Return lst
    End Function

    Public Function AccessorsUsersList(ObjectName As String, ObjectId As Integer) As List(Of User) Implements ISCOBALService.AccessorsUsersList
        Dim ids = Rows("Accessor", Function(r) r("ObjectName") = ObjectName AndAlso r("ObjectId") = ObjectId).Select(Function(r) CStr(r("UserId"))).ToList()
        Dim lst = List(Of User)("User", Function(r) ids.Contains(CStr(r("UserId"))))
        Take(String.Format("AccessorsUsersList {0} {1}: {2} user(s)", ObjectName, ObjectId, lst.Count))
        Return lst
    End Function

    ''' <summary>The rows of table "Adhoc&lt;id&gt;" whose CompanyId is the given company.</summary>
    Public Function AdhocExecute(AdhocId As Integer, CompanyId As Integer, UserId As Integer, FromDate As Date, ToDate As Date, AsOfDate As Date, Filter1 As Integer, Filter2 As Integer, Filter3 As Integer, Filter4 As Integer) As DataTable Implements ISCOBALService.AdhocExecute
        Dim result As DataTable = Data.Tables("Adhoc" & AdhocId).Clone()
        For Each row In Rows(result.TableName, Function(r) r("CompanyId") = CompanyId)
            result.ImportRow(row)
        Next
        Take(String.Format("AdhocExecute {0} for company {1}, user {2}: {3} row(s)", AdhocId, CompanyId, UserId, result.Rows.Count))
        Return result
    End Function

    ''' <summary>Writes the data as it stands to a new file beside the data file.</summary>
    Public Sub DBBackup() Implements ISCOBALService.DBBackup
        Dim file As String = Path.Combine(Path.GetDirectoryName(DataFile), String.Format("{0}-backup-{1:yyyyMMddHHmmssfff}.xml", Path.GetFileNameWithoutExtension(DataFile), Now))
        Take("DBBackup: " & file)
        Data.WriteXml(file)
    End Sub

    Public Sub JobDaily() Implements ISCOBALService.JobDaily
        Take("JobDaily: taken (the daily work belongs to the real service)")
    End Sub

    Public Sub InvoiceRecurring() Implements ISCOBALService.InvoiceRecurring
        Take("InvoiceRecurring: taken (the invoicing belongs to the real service)")
    End Sub

    ''' <summary>Marks the Punch rows not yet migrated as migrated and returns their count.</summary>
    Public Function MigratePunches(ByRef Message As String) As Integer Implements ISCOBALService.MigratePunches
        If Not Data.Tables.Contains("Punch") Then
            Message = "no Punch table in " & DataFile
            Take("MigratePunches: " & Message)
            Return -1
        End If
        Dim fresh = Rows("Punch", Function(r) Not CBool(r("Migrated")))
        Take(String.Format("MigratePunches: {0} punch(es) migrated", fresh.Count))
        For Each row In fresh
            row("Migrated") = "true"
        Next
        Return fresh.Count
    End Function
End Class
