Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.ServiceModel
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One agent against the stand-in, hosted on a free loopback port with user 1 (agent, agent-pass)
''' and the given tables. Settings.xml and the log sit beside the agent's exe, as when it runs.
''' </summary>
Public Class AgentRun
    Implements IDisposable

    Public ReadOnly Agent As New LORSAZOAgent
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly Printed As New StringWriter
    Public ReadOnly Host As ServiceHost
    Public ReadOnly Url As String
    Private ReadOnly LogFile As String = Path.Combine(Path.GetDirectoryName(GetType(LORSAZOAgent).Assembly.Location), "LORSAZOAgentLog.txt")

    Public Sub New(ByVal tables As String, Optional ByVal password As String = "agent-pass")
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Path.Combine(Folder, "data.xml"), "<StandIn><User><UserId>1</UserId><UserName>agent</UserName><Password>agent-pass</Password><LicenseExpiryDays>30</LicenseExpiryDays></User>" & tables & "</StandIn>")
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Url = String.Format("http://localhost:{0}/LORSAZO", CType(free.LocalEndpoint, IPEndPoint).Port)
        free.Stop()
        Console.SetOut(Printed)
        Host = LORSAZO.StandIn.StandInService.Start(Path.Combine(Folder, "data.xml"), Url)
        File.WriteAllText(LogFile.Replace("LORSAZOAgentLog.txt", "Settings.xml"), String.Format("<Settings><coSettings><WCFServiceURL>{0}</WCFServiceURL><Username>agent</Username><Password>{1}</Password></coSettings></Settings>", Url, password))
        File.Delete(LogFile)
        CurrentUser = Nothing
    End Sub

    ''' <summary>The stand-in's data as it stands, which a test may change.</summary>
    Public Function Store() As DataSet
        Return CType(Host.SingletonInstance, LORSAZO.StandIn.StandInService).Data
    End Function

    Public Function Rows(ByVal table As String) As DataRow()
        Return If(Store.Tables.Contains(table), Store.Tables(table).Select(), New DataRow() {})
    End Function

    ''' <summary>Calls one of the agent's own members, private ones too.</summary>
    Public Function Run(ByVal member As String, ParamArray args() As Object) As Object
        Return GetType(LORSAZOAgent).GetMethod(member, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).Invoke(Agent, args)
    End Function

    ''' <summary>Logs in, then runs one job as ExecuteJob does when it comes due.</summary>
    Public Sub RunJob(ByVal code As String, Optional ByVal jobId As Integer = 0, Optional ByVal forAdhoc As Boolean = False)
        Assert.True(Run("Login"))
        Run("ExecuteJob", code, jobId, forAdhoc)
    End Sub

    Public Function Log() As String
        Return If(File.Exists(LogFile), File.ReadAllText(LogFile), "")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Close()
        Directory.Delete(Folder, True)
    End Sub
End Class
