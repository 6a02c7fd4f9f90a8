''' <summary>
''' Values shared by the agent and the service provider. Login sets both: the service address and
''' the signed-in user, whose TicketNo every later call sends.
''' </summary>
Public Module Globals
    Public WCFServiceURL As String
    Public CurrentUser As LORSAZO.Model.Common.User
End Module
