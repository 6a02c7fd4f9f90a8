Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Namespace Model.Common
    ''' <summary>
    ''' Login stores the User that Authenticate returns in Globals.CurrentUser. Its fields then feed
    ''' later calls and mails: the adhoc test expects PreparedBy 1 (this user's id) and a recipient
    ''' name made of TitleName, a space and DisplayName.
    ''' </summary>
    Public Class User
        Public Property UserId As Integer
        Public Property CompanyId As Integer
        Public Property Email As String
        Public Property TitleName As String
        Public Property DisplayName As String
        ''' <summary>-1 when the sign-in failed.</summary>
        Public Property SessionId As Integer = -1
        Public Property TicketNo As String
        Public Property LicenseExpiryDays As Integer
        ''' <summary>
        ''' RetInfo is created with each new User, so reading RetInfo.IsSuccessfull on a fresh
        ''' instance never meets Nothing unless something replaces it.
        ''' </summary>
        Public Property RetInfo As New ReturnInfo
    End Class

    Public Class ReturnInfo
        Public Property IsSuccessfull As Boolean
        Public Property RetNo As Integer
        Public Property RetMessage As String
    End Class

    ''' <summary>
    ''' Job.StatusId is a plain Integer, not this enum, but the values line up with it. In the agent
    ''' tests, a due job with StatusId 0 is not run.
    ''' </summary>
    Public Enum JobStatus
        Disabled = 0
        Enabled = 1
    End Enum

    Public Class Job
        Public Property JobId As Integer
        Public Property JobCode As String
        Public Property ForAdhoc As Boolean
        Public Property IsEnabled As Boolean
        Public Property StatusId As Integer
        Public Property IsRunning As Boolean
        Public Property StartRun As Date
        Public Property NextRun As Date
        Public Property LastSuccessfullRun As Date
        ''' <summary>Minutes between two runs of the job.</summary>
        Public Property IntervalMinutes As Integer

        ''' <summary>The next run after FromTime by the job's schedule.</summary>
        Public Function NextScheduleDateTime(ByVal FromTime As Date) As Date
            ' With IntervalMinutes 30, a FromTime of 10:00 gives 10:30. An IntervalMinutes of 0
            ' returns FromTime itself, and a negative one returns an earlier time.
            Return FromTime.AddMinutes(IntervalMinutes)
        End Function
    End Class

    Public Class Email
        Public Property EmailTo As String
        Public Property Subject As String
        Public Property Body As String
        Public Property PreparedBy As Integer
        Public Property WithEmailTemplate As Boolean
        Public Property RecepientName As String
    End Class

    Public Class EmailSetting
        Public Property Attempts As Integer
        Public Property SendCount As Integer
    End Class

    Public Enum EmailTemplateEnum
        BirthdayGreeting = 1
    End Enum

    ''' <summary>
    ''' Each row is one line of a user's daily notifications. Color packs ARGB into one Integer: for
    ''' example, -65536 is &amp;HFFFF0000, meaning alpha FF, red FF, and green and blue 00, which
    ''' the notification mail shows as background #FF0000.
    ''' </summary>
    Public Class Notification
        Public Property UserId As Integer
        Public Property Email As String
        Public Property UserTitleName As String
        Public Property UserDisplayName As String
        ''' <summary>A packed ARGB integer.</summary>
        Public Property Color As Integer
        Public Property Description As String
    End Class

    Public Class Adhoc
        Public Property AdhocId As Integer
        Public Property AdhocName As String

        ''' <summary>An HTML table: a header row of the column names, then one row per data row.</summary>
        Public Function ConvertDataTableToHtml(ByVal dt As DataTable) As String
            ' The header row is always written, so a table with no rows still gives a table
            ' holding only its header. A table with no columns gives an empty tr.
            Dim sb As New StringBuilder("<table border='1'><tr>")
            ' Header cells and data cells walk the same Columns collection in its order, so each
            ' td lines up under its th.
            For Each col As DataColumn In dt.Columns
                sb.Append("<th>").Append(WebUtility.HtmlEncode(col.ColumnName)).Append("</th>")
            Next
            sb.Append("</tr>")
            For Each row As DataRow In dt.Rows
                sb.Append("<tr>")
                For Each col As DataColumn In dt.Columns
                    ' HtmlEncode turns markup in values into text: x<y becomes x&lt;y. A DBNull
                    ' cell gives an empty td, because DBNull converts to an empty string. Dates
                    ' and decimals follow the current culture through ToString().
                    sb.Append("<td>").Append(WebUtility.HtmlEncode(row(col).ToString())).Append("</td>")
                Next
                sb.Append("</tr>")
            Next
            Return sb.Append("</table>").ToString()
        End Function
    End Class

    Public Class Expressions
        ''' <summary>True for an address of the form name@domain.tld.</summary>
        Public Shared Function IsEmailFormat(ByVal Text As String) As Boolean
            Return Not String.IsNullOrEmpty(Text) AndAlso Regex.IsMatch(Text, "^[\w.%+-]+@[\w-]+(\.[\w-]+)*\.[A-Za-z]{2,}$")
        End Function
    End Class
End Namespace

Namespace Model.HR
    Public Class EmployeeMini
        Public Property EmployeeName As String
        Public Property Email As String
    End Class
End Namespace

Namespace Model.Utility
    Public Class General
        ''' <summary>This machine's first IPv4 address that is not loopback, else its first address.</summary>
        Public Shared Function GetIPAddress() As String
            Dim addrs As IPAddress() = Dns.GetHostAddresses(Dns.GetHostName())
            Dim ip = addrs.FirstOrDefault(Function(a) a.AddressFamily = Sockets.AddressFamily.InterNetwork AndAlso Not IPAddress.IsLoopback(a))
            If ip Is Nothing Then ip = addrs.FirstOrDefault()
            Return If(ip Is Nothing, IPAddress.Loopback.ToString(), ip.ToString())
        End Function
    End Class
End Namespace
