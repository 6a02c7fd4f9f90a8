Imports System.ServiceModel
Imports LORSAZO.Model.Common
Imports LORSAZO.Model.HR

Namespace WCFInterface
    ''' <summary>
    ''' The LORSAZO WCF service contract, served at &lt;base&gt;/LORSAZOService.svc over BasicHttpBinding.
    ''' Every call carries a ClientAppCode header, and every call after Authenticate a TicketNo header.
    ''' </summary>
    <ServiceContract()>
    Public Interface ISCOBALService
        ''' <summary>
        ''' The outcome comes back inside the returned User: RetInfo carries IsSuccessfull, RetNo
        ''' and RetMessage. SessionId stays at its default of -1 when sign-in fails. On success,
        ''' TicketNo is the value that every later call sends.
        ''' </summary>
        <OperationContract()> Function Authenticate(UserName As String, Password As String, ApplicationId As Integer, IPAddress As String, ClientAppCode As String, MachineName As String, IsService As Boolean, LanguageId As Integer) As User
        <OperationContract()> Function JobList(EnabledOnly As Boolean) As List(Of Job)
        <OperationContract()> Sub JobUpdate(Job As Job)
        <OperationContract()> Function AdhocListScheduled(JobId As Integer) As List(Of Adhoc)
        <OperationContract()> Function AccessorsUsersList(ObjectName As String, ObjectId As Integer) As List(Of User)
        ''' <summary>
        ''' The adhoc test shows the returned DataTable being turned into an e-mail body by
        ''' Adhoc.ConvertDataTableToHtml, with one mail per accessor.
        ''' </summary>
        <OperationContract()> Function AdhocExecute(AdhocId As Integer, CompanyId As Integer, UserId As Integer, FromDate As Date, ToDate As Date, AsOfDate As Date, Filter1 As Integer, Filter2 As Integer, Filter3 As Integer, Filter4 As Integer) As DataTable
        <OperationContract()> Sub EmailPrepare(Email As Email)
        <OperationContract()> Function EmailSettingRow(EmailSettingId As Integer) As EmailSetting
        ''' <summary>
        ''' Attempts and SendCount have the same names as the fields of EmailSetting, so a caller
        ''' can pass the values from the row that EmailSettingRow returns.
        ''' </summary>
        <OperationContract()> Function EmailQueue(EmailSettingId As Integer, Attempts As Integer, SendCount As Integer, IncludeSent As Boolean) As List(Of Email)
        <OperationContract()> Sub SendEmail(Email As Email, Setting As EmailSetting)
        <OperationContract()> Function EmailTemplate(Template As EmailTemplateEnum) As String
        <OperationContract()> Function EmployeeBirthday() As List(Of EmployeeMini)
        <OperationContract()> Function NotificationEmails(UserId As Integer?) As List(Of Notification)
        <OperationContract()> Sub InvoiceRecurring()
        <OperationContract()> Sub JobDaily()
        <OperationContract()> Sub DBBackup()
        ''' <summary>
        ''' Message is ByRef, so the service can send a text back alongside the returned count.
        ''' </summary>
        <OperationContract()> Function MigratePunches(ByRef Message As String) As Integer
    End Interface
End Namespace
