Imports LORSAZO.Model.Common
Imports Xunit

Public Class AdhocTests
    ''' <summary>
    ''' Besides the User row, this adds an Accessor row tying the user to object coAdhoc with id 5.
    ''' That makes every user built here an accessor of report 5.
    ''' </summary>
    Private Shared Function User(ByVal id As Integer, ByVal company As Integer, ByVal email As String) As String
        Return String.Format("<User><UserId>{0}</UserId><CompanyId>{1}</CompanyId><Email>{2}</Email><TitleName>Dr.</TitleName><DisplayName>U{0}</DisplayName></User><Accessor><ObjectName>coAdhoc</ObjectName><ObjectId>5</ObjectId><UserId>{0}</UserId></Accessor>", id, company, email)
    End Function

    <Fact>
    Public Sub AdhocJobMailsEachAccessorTheirCompanysRows()
        ' Report 5 hangs on job 9. Its table Adhoc5 holds one row for company 1 (Pens) and one for
        ' company 2 (Ink).
        Dim report As String = "<Adhoc><AdhocId>5</AdhocId><AdhocName>Sales</AdhocName><JobId>9</JobId></Adhoc><Adhoc5><CompanyId>1</CompanyId><Item>Pens</Item></Adhoc5><Adhoc5><CompanyId>2</CompanyId><Item>Ink</Item></Adhoc5>"
        ' User 4 is in company 1, but "no-address" fails IsEmailFormat, so only users 2 and 3 are
        ' expected to get mail.
        Using run As New AgentRun(report & User(2, 1, "u2@mail.test") & User(3, 2, "u3@mail.test") & User(4, 1, "no-address"))
            run.RunJob("Anything", 9, True)
            ' The first six columns are the Email properties in the order Save wrote them:
            ' EmailTo, Subject, Body, PreparedBy, WithEmailTemplate, RecepientName.
            Dim mails = run.Rows("QueuedEmail").Select(Function(m) String.Join("|", m.ItemArray.Take(6))).ToArray()
            Assert.Equal({"u2@mail.test|Sales|<table border='1'><tr><th>CompanyId</th><th>Item</th></tr><tr><td>1</td><td>Pens</td></tr></table>|1|True|Dr. U2",
                          "u3@mail.test|Sales|<table border='1'><tr><th>CompanyId</th><th>Item</th></tr><tr><td>2</td><td>Ink</td></tr></table>|1|True|Dr. U3"}, mails)
        End Using
    End Sub

    <Fact>
    Public Sub ConvertDataTableToHtmlGivesHeaderThenRowsInColumnOrder()
        Dim dt As New DataTable("R")
        dt.Columns.Add("B")
        dt.Columns.Add("A", GetType(Integer))
        Assert.Equal("<table border='1'><tr><th>B</th><th>A</th></tr></table>", New Adhoc().ConvertDataTableToHtml(dt))
        ' With no rows, the first assert saw only the header. Now "x<y" must come out encoded, and
        ' the Integer column prints as plain digits.
        dt.Rows.Add("x<y", 2)
        dt.Rows.Add("z", 3)
        Assert.Equal("<table border='1'><tr><th>B</th><th>A</th></tr><tr><td>x&lt;y</td><td>2</td></tr><tr><td>z</td><td>3</td></tr></table>", New Adhoc().ConvertDataTableToHtml(dt))
    End Sub
End Class
