' Wraps one client channel to the remote service, built from the shared WCFServiceURL each time an
' instance is created. The constructor opens an OperationContextScope on the new channel and adds
' the ClientAppCode header, plus TicketNo once a logged-in user with a session exists, so every
' call through channel carries them. Callers use an instance in a Using block on a single thread.
' Dispose then ends the scope and closes or aborts the channel and factory.
Imports LORSAZO.WCFInterface
Imports LORSAZO.Model.Common
Imports System.ServiceModel
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.ServiceModel.Description
Imports System.ServiceModel.Channels


Namespace WCFReference
Public Class WCFServiceProvider
    Implements IDisposable
    Dim binding As BasicHttpBinding
    Dim address As EndpointAddress
    Dim factory As ChannelFactory(Of ISCOBALService)
    Public channel As ISCOBALService
    Dim AddHeader As AddressHeader
    Public scope As OperationContextScope
    Private Const ClientAppCode As String = "CLIENT_APP_CODE"
    Private disposedValue As Boolean
    Public Sub New()
        ' Raising the receive limit lets large replies, such as report DataTables, past the
        ' default 65,536-byte cap.
        binding = New BasicHttpBinding() With {.MaxReceivedMessageSize = Integer.MaxValue}
        ' Any URL containing the text https switches to transport security; other URLs stay on
        ' plain HTTP.
        If WCFServiceURL.Contains("https") Then
            binding.Security.Mode = BasicHttpSecurityMode.Transport
        End If
        address = New EndpointAddress(WCFServiceURL)
        factory = New ChannelFactory(Of ISCOBALService)(binding, address)
        channel = factory.CreateChannel()
        AddWCFHeadertoChannel(CType(channel, IClientChannel))
    End Sub
    ''' <summary>
    ''' Accepts a server certificate only when the SSL check reported no policy errors.
    ''' </summary>
    Public Function ValidateServerCertificate(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function
    Private Sub AddWCFHeadertoChannel(channel As IClientChannel)
        'Add the headers each time the channel is created
        scope = New OperationContextScope(channel)
        Dim xClientAppCode = MessageHeader.CreateHeader("ClientAppCode", "", ClientAppCode)
        OperationContext.Current.OutgoingMessageHeaders.Add(xClientAppCode)
        ' The ticket is added only for a user whose session is not -1, so the login call is sent
        ' without it.
        If IsNothing(CurrentUser) = False AndAlso CurrentUser.SessionId <> -1 Then
            Dim xTicketNo = MessageHeader.CreateHeader("TicketNo", "", CurrentUser.TicketNo)
            OperationContext.Current.OutgoingMessageHeaders.Add(xTicketNo)
        End If

    End Sub

#Region "IDisposable Support"

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' The scope is disposed first, on the thread that made it, to restore the previous
                ' context. A faulted channel cannot close, so it is aborted instead.
                scope.Dispose()
                Try
                    CType(channel, IClientChannel).Close()
                    factory.Close()
                Catch ex As Exception
                    CType(channel, IClientChannel).Abort()
                    factory.Abort()
                End Try
                binding = Nothing
                address = Nothing
                factory = Nothing
                channel = Nothing
            End If
        End If
        ' The flag is set even when disposing is False, so a later call does no cleanup.
        Me.disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
End Namespace
