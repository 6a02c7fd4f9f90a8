Imports System.IO
Imports System.ServiceModel
Imports LORSAZO.SAgent.WCFReference
Imports Xunit

''' <summary>
''' Runs named agent jobs in an AgentRun harness and checks what they leave behind: backup files,
''' printed output and log lines. The constructor takes punch XML (empty for none), and printed text
''' and the log build up across runs in one Using block.
''' </summary>
Public Class ServerJobTests
    <Fact>
    Public Sub ServerJobsReachTheServiceWithTheTicket()
        Using run As New AgentRun("")
            run.RunJob("DBBackup")
            ' Assert.Single fails unless exactly one backup file matches.
            Dim backup As String = Assert.Single(Directory.GetFiles(run.Folder, "data-backup-*.xml"))
            Assert.Contains("<UserName>agent</UserName>", File.ReadAllText(backup))
            run.RunJob("DailyJobs")
            Assert.Contains("JobDaily: taken", run.Printed.ToString())
            run.RunJob("RecurringInvoices")
            Assert.Contains("InvoiceRecurring: taken", run.Printed.ToString())
            ' An empty log means none of the three jobs logged anything.
            Assert.Equal("", run.Log())
        End Using
    End Sub

    <Fact>
    Public Sub PunchMigrationLogsEachOutcome()
        Using run As New AgentRun("<Punch><Migrated>false</Migrated></Punch><Punch><Migrated>true</Migrated></Punch><Punch><Migrated>false</Migrated></Punch>")
            run.RunJob("PunchMigration")
            Assert.Contains("| MigratePunches | 2 Punch(s) migrated successfully", run.Log())
            ' The first run handled both unmigrated punches, so nothing new remains.
            run.RunJob("PunchMigration")
            Assert.Contains("| MigratePunches | Could not find any new punches!", run.Log())
            ' Dropping the table forces the retrieval-failure message, which names the run folder.
            run.Store.Tables.Remove("Punch")
            run.RunJob("PunchMigration")
            Assert.Contains("| MigratePunches | Could not retrieve punches from database: no Punch table in " & run.Folder, run.Log())
        End Using
    End Sub

    <Fact>
    Public Sub ProviderDisposeClosesItsChannelAndRestoresTheContext()
        Using run As New AgentRun("")
            Assert.True(run.Run("Login"))
            ' Captured before the provider exists, so Dispose must restore exactly this context.
            Dim before As OperationContext = OperationContext.Current
            Dim wcf As New WCFServiceProvider
            Dim channel As ICommunicationObject = wcf.channel
            wcf.channel.DBBackup()
            wcf.Dispose()
            Assert.Equal(CommunicationState.Closed, channel.State)
            Assert.Same(before, OperationContext.Current)
        End Using
    End Sub
End Class
