Imports LORSAZO.Model.Common
Imports Xunit

Public Class MailJobTests
    ''' <summary>
    ''' Setting 1 allows a mail 3 attempts and sends up to 10 mails per run.
    ''' </summary>
    Private Const Setting As String = "<EmailSetting><EmailSettingId>1</EmailSettingId><Attempts>3</Attempts><SendCount>10</SendCount></EmailSetting>"
    ''' <summary>
    ''' The XML escapes make the Text column hold an img tag. The birthday test expects its
    ''' placeholder to be replaced by the service URL followed by /images/hbd.png.
    ''' </summary>
    Private Const Template As String = "<EmailTemplate><Template>BirthdayGreeting</Template><Text>&lt;img src='@#$HBDIMAGEURL'/&gt;</Text></EmailTemplate>"

    Private Shared Function Queued(ByVal settingId As Integer, ByVal emailTo As String, ByVal tries As Integer) As String
        Return String.Format("<QueuedEmail><EmailSettingId>{0}</EmailSettingId><EmailTo>{1}</EmailTo><Subject>S</Subject><Body>B</Body><Tries>{2}</Tries><Sent>false</Sent></QueuedEmail>", settingId, emailTo, tries)
    End Function

    Private Shared Function Employee(ByVal email As String, ByVal born As Date) As String
        Return String.Format("<Employee><EmployeeName>Ann</EmployeeName><Email>{0}</Email><DateOfBirth>{1:s}</DateOfBirth></Employee>", email, born)
    End Function

    Private Shared Function Notice(ByVal userId As Integer, ByVal description As String) As String
        Return String.Format("<Notification><UserId>{0}</UserId><Email>u{0}@mail.test</Email><UserTitleName>Ms.</UserTitleName><UserDisplayName>User {0}</UserDisplayName><Color>-65536</Color><Description>{1}</Description></Notification>", userId, description)
    End Function

    Private Shared Function Mails(ByVal run As AgentRun, ByVal column As String) As String()
        Return run.Rows("QueuedEmail").Select(Function(r) CStr(r(column)).ToLower()).ToArray()
    End Function

    <Fact>
    Public Sub EmailSenderSendsTheSendableMailOfSettingOne()
        ' Mail a is sendable. Mail b already has 3 tries, which is not below Attempts 3, so it is
        ' skipped. Mail c belongs to setting 2.
        Using run As New AgentRun(Setting & Queued(1, "a@mail.test", 0) & Queued(1, "b@mail.test", 3) & Queued(2, "c@mail.test", 0))
            run.RunJob("EmailSender")
            Assert.Equal({"true", "false", "false"}, Mails(run, "Sent"))
        End Using
    End Sub

    <Fact>
    Public Sub EmailSender2SendsSettingTwoAndNothingWithoutIt()
        Using run As New AgentRun(Setting & Queued(1, "a@mail.test", 0) & Queued(2, "c@mail.test", 0))
            ' No EmailSetting row has id 2 yet, so this run sends nothing, and setting 1's mail is
            ' left alone too.
            run.RunJob("EmailSender2")
            Assert.Equal({"false", "false"}, Mails(run, "Sent"))
            ' Renumbering the only setting to 2 lets the next run find it. Then only c, which is
            ' queued under setting 2, gets sent.
            run.Rows("EmailSetting")(0)("EmailSettingId") = 2
            run.RunJob("EmailSender2")
            Assert.Equal({"false", "true"}, Mails(run, "Sent"))
        End Using
    End Sub

    <Fact>
    Public Sub EmployeeBirthdayGreetsWhoIsBornToday()
        ' Ann's date of birth has today's month and day. Bob's falls tomorrow, so only Ann should
        ' be greeted.
        Using run As New AgentRun(Template & Employee("ann@mail.test", Today.AddYears(-30)) & Employee("bob@mail.test", Today.AddDays(1)))
            run.RunJob("EmployeeBirthday")
            Dim mail As DataRow = Assert.Single(run.Rows("QueuedEmail"))
            ' WithEmailTemplate is False, and RecepientName is an empty string because Save writes
            ' an unset property with Convert.ToString.
            Assert.Equal({"ann@mail.test", "Happy Birthday ♥Ann♥", "<img src='" & run.Url & "/images/hbd.png'/>", "False", ""},
                         {mail("EmailTo"), mail("Subject"), mail("Body"), mail("WithEmailTemplate"), mail("RecepientName")})
        End Using
    End Sub

    <Fact>
    Public Sub BirthdaysWithoutValidAddressOrNoneTodaySendNothing()
        ' Both employees are born today, but "not-an-address" and "" both fail IsEmailFormat, so
        ' no mail is queued.
        Using run As New AgentRun(Template & Employee("not-an-address", Today) & Employee("", Today))
            run.RunJob("EmployeeBirthday")
            Assert.Empty(run.Rows("QueuedEmail"))
        End Using
        ' Nobody is born today: the missing template is never fetched, so nothing fails.
        Using run As New AgentRun(Employee("bob@mail.test", Today.AddDays(1)))
            run.RunJob("EmployeeBirthday")
            ' An empty log means the job wrote no line at all, errors included.
            Assert.Equal("", run.Log())
        End Using
    End Sub

    <Fact>
    Public Sub NotificationEmailsMailsEachUsersRun()
        ' Two notices for user 7 are followed by one for user 8.
        Using run As New AgentRun(Notice(7, "First") & Notice(7, "Second") & Notice(8, "Third"))
            run.RunJob("NotificationEmails")
            ' The two consecutive notices for user 7 go into a single mail, so there are two mails
            ' in all.
            Assert.Equal({"u7@mail.test", "u8@mail.test"}, Mails(run, "EmailTo"))
            Dim mail As DataRow = run.Rows("QueuedEmail")(0)
            Assert.Equal(String.Format("Notifications [{0:dd-MMM-yyyy}]", Today), mail("Subject"))
            Assert.Equal("Ms. User 7", mail("RecepientName"))
            ' Lines are numbered 1- and 2- in the order the notices came. The Color -65536 is
            ' rendered as #FF0000.
            Assert.Equal("<b>Here is a summary of your daily notifications:</b><br/><br/><span style='background:#FF0000'>1-</span> First<br/><span style='background:#FF0000'>2-</span> Second<br/>", mail("Body"))
        End Using
    End Sub

    <Fact>
    Public Sub SplitNotificationRunsGiveOneMailEach()
        ' Notices for the same user are merged only when they are adjacent. Here user 8 sits
        ' between user 7's two notices, so user 7 gets two mails.
        Using run As New AgentRun(Notice(7, "First") & Notice(8, "Second") & Notice(7, "Third"))
            run.RunJob("NotificationEmails")
            Assert.Equal({"u7@mail.test", "u8@mail.test", "u7@mail.test"}, Mails(run, "EmailTo"))
        End Using
    End Sub

    <Fact>
    Public Sub IsEmailFormatTakesNameAtDomainDotTldOnly()
        Assert.True(Expressions.IsEmailFormat("ann.lee+hr@mail.example.com"))
        ' Passing bad as the assert's message makes a failure name the input that slipped through.
        For Each bad In {Nothing, "", "ann", "@mail.test", "ann@mail", "ann lee@mail.test", "ann@@mail.test"}
            Assert.False(Expressions.IsEmailFormat(bad), bad)
        Next
    End Sub
End Class
