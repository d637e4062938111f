Imports System.Buffers
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports SmtpServer
Imports SmtpServer.Authentication
Imports SmtpServer.Protocol
Imports SmtpServer.Storage

''' <summary>
''' A real SMTP server (the SmtpServer package) on 127.0.0.1 at a free port. It refuses recipients
''' whose address starts with "bad", keeps every message that arrives, and, when a user is given,
''' requires that user to authenticate.
''' </summary>
Public Class TestSmtpServer
    Implements IDisposable

    ''' <summary>
    ''' One stored delivery: the envelope recipients as user@host, the authenticated user name, and
    ''' the parsed MIME message.
    ''' </summary>
    Public Class Received
        Public Property Recipients As List(Of String)
        Public Property User As String
        Public Property Message As MimeKit.MimeMessage
    End Class

    ''' <summary>
    ''' Property initializers run before the constructor body, so the endpoint lambda in New already
    ''' sees the chosen port.
    ''' </summary>
    Public ReadOnly Property Port As Integer = FreePort()
    ''' <summary>
    ''' The same list is handed to Store, which adds to it from server sessions while tests read it.
    ''' </summary>
    Public ReadOnly Property Messages As New List(Of Received)
    Private ReadOnly mCancel As New CancellationTokenSource()

    Public Sub New(Optional userName As String = Nothing, Optional password As String = Nothing,
                   Optional certificate As X509Certificate2 = Nothing)
        Dim options = New SmtpServerOptionsBuilder().ServerName("localhost").Endpoint(
            Sub(e)
                e.Endpoint(New IPEndPoint(IPAddress.Loopback, Port))
                ' AllowUnsecureAuthentication lets AUTH run over a plain connection, so tests
                ' without a certificate can still log in.
                If userName IsNot Nothing Then e.AuthenticationRequired().AllowUnsecureAuthentication()
                If certificate IsNot Nothing Then e.Certificate(certificate)
            End Sub).Build()
        Dim services As New ComponentModel.ServiceProvider()
        services.Add(New Store With {.Messages = Messages})
        services.Add(New DelegatingMailboxFilter(Function(context, toBox, fromBox) Not toBox.User.StartsWith("bad")))
        ' Credentials are compared with the constructor arguments; when no user is given,
        ' authentication is not required and this check does not decide anything.
        services.Add(New DelegatingUserAuthenticator(Function(u, p) u = userName AndAlso p = password))
        Dim server As New SmtpServer.SmtpServer(options, services)
        ' StartAsync is not awaited: the server keeps running in the background until Dispose
        ' cancels mCancel.
        server.StartAsync(mCancel.Token)
    End Sub

    Public Shared Function FreePort() As Integer
        ' Port 0 makes the system pick an unused port; the listener is stopped at once so the
        ' server can bind that port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>Keeps each message with its envelope recipients and the user that sent it.</summary>
    Private Class Store
        Inherits MessageStore
        Public Messages As List(Of Received)

        Public Overrides Function SaveAsync(context As ISessionContext, transaction As IMessageTransaction,
                                            buffer As ReadOnlySequence(Of Byte), cancellationToken As CancellationToken) As Task(Of SmtpResponse)
            Dim received As New Received With {
                .Recipients = transaction.To.Select(Function(m) m.User & "@" & m.Host).ToList(),
                .User = context.Authentication.User,
                .Message = MimeKit.MimeMessage.Load(New System.IO.MemoryStream(buffer.ToArray()))}
            ' SaveAsync runs on server threads, so additions are serialized by locking the list
            ' itself.
            SyncLock Messages
                Messages.Add(received)
            End SyncLock
            Return Task.FromResult(SmtpResponse.Ok)
        End Function
    End Class

    Public Sub Dispose() Implements IDisposable.Dispose
        mCancel.Cancel()
    End Sub
End Class
