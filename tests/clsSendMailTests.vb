Imports System.Net
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Xunit

''' <summary>
''' Drives clsSendMail as a .NET caller does: properties, WithEvents handlers and Send, against a
''' real SMTP server on 127.0.0.1.
''' </summary>
Public Class clsSendMailTests
    Implements IDisposable

    ''' <summary>
    ''' Assigning a new instance in NewMail rewires every Handles clause to it, so the handlers
    ''' record only the current mail object's events.
    ''' </summary>
    Private WithEvents Mail As clsSendMail
    ''' <summary>
    ''' xUnit creates one class instance per test, so each test gets its own server and message
    ''' list, which Dispose stops.
    ''' </summary>
    Private ReadOnly Server As New TestSmtpServer()
    Private Successes As Integer
    Private Errors As New List(Of SmtpStatusCode)
    Private Failed As String()
    Private Failed2 As String()

    Private Sub OnSuccess() Handles Mail.SendSuccesfulNET
        Successes += 1
    End Sub

    Private Sub OnError(code As SmtpStatusCode, message As String) Handles Mail.SMTPExceptionNET
        Errors.Add(code)
    End Sub

    Private Sub OnFailed(list() As String) Handles Mail.FailedReceipientsNET
        Failed = list
    End Sub

    ''' <summary>
    ''' The ByRef form of the failed-recipients event is recorded separately so tests can require
    ''' both events to carry the same list.
    ''' </summary>
    Private Sub OnFailed2(ByRef list() As String) Handles Mail.FailedReceipients2NET
        Failed2 = list
    End Sub

    ''' <summary>A new mail object with its recorded events cleared, addressed to the given port.</summary>
    Private Function NewMail(recipient As String, Optional port As Integer = 0) As clsSendMail
        ' A test may send several mails, so the recorded events are reset before each one.
        Successes = 0 : Errors.Clear() : Failed = Nothing : Failed2 = Nothing
        ' A port of 0 selects this class's server; any other value points at another server or at
        ' a port with no listener.
        Mail = New clsSendMail With {.SMTPHost = "127.0.0.1", .SMTPPort = If(port = 0, Server.Port, port),
            .From = "me@example.com", .Recipient = recipient, .Subject = "Hello", .BodyText = "Hi"}
        Return Mail
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
    End Sub

    <Fact>
    Public Sub Delivery_CarriesEveryPartToEveryRecipient()
        Dim file = IO.Path.GetTempFileName()
        IO.File.WriteAllText(file, "attached text")
        ' Delimiter is not set here, so ";" is expected to separate the addresses and the display
        ' names.
        With NewMail("ann@example.com;bob@example.com")
            .RecipientDisplayName = "Ann;Bob"
            .CcRecipient = "cc@example.com"
            .BccRecipient = "bcc@example.com"
            .ReplyToAddress = "reply@example.com"
            .Attachment = file
            .UseHTML = True
            .BodyText = "<b>Hi</b>"
            .ReadReceipt = True
            .Subject = "Grüße ✓"
            Assert.True(.Send())
        End With
        Assert.Equal(1, Successes)
        Assert.Empty(Errors)
        Dim got = Assert.Single(Server.Messages)
        ' The envelope must hold Bcc as well as To and Cc; Order() sorts it so the order of RCPT
        ' commands does not matter.
        Assert.Equal({"ann@example.com", "bcc@example.com", "bob@example.com", "cc@example.com"}, got.Recipients.Order())
        Dim m = got.Message
        ' Display names pair with addresses by position: Ann with ann@, Bob with bob@.
        Assert.Equal({"Ann", "Bob"}, m.To.Mailboxes.Select(Function(a) a.Name))
        Assert.Equal("cc@example.com", m.Cc.Mailboxes.Single().Address)
        Assert.Equal("reply@example.com", m.ReplyTo.Mailboxes.Single().Address)
        ' ReadReceipt is expected to add a Disposition-Notification-To header holding the sender
        ' address.
        Assert.Equal("me@example.com", m.Headers("Disposition-Notification-To"))
        ' The non-ASCII subject must survive header encoding and decoding unchanged.
        Assert.Equal("Grüße ✓", m.Subject)
        Assert.Contains("<b>Hi</b>", m.HtmlBody)
        Dim part = CType(m.Attachments.Single(), MimeKit.MimePart)
        Dim content As New IO.MemoryStream()
        ' DecodeTo removes the transfer encoding so the file's original text can be compared.
        part.Content.DecodeTo(content)
        Assert.Equal("attached text", Text.Encoding.UTF8.GetString(content.ToArray()))
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub Names_OneNameServesAllElseEachAddressIsItsOwnName()
        ' "Team" is one name for three addresses and must be used for each of them; "Ann,Bob"
        ' gives two names for three addresses, so each address becomes its own name.
        For Each names In {"Team", "Ann,Bob"}
            With NewMail("a@example.com,b@example.com,c@example.com")
                .Delimiter = ","
                .RecipientDisplayName = names
                Assert.True(.Send())
            End With
        Next
        Assert.Equal({"Team", "Team", "Team"}, Server.Messages(0).Message.To.Mailboxes.Select(Function(a) a.Name))
        Assert.Equal({"a@example.com", "b@example.com", "c@example.com"},
                     Server.Messages(1).Message.To.Mailboxes.Select(Function(a) a.Name))
    End Sub

    <Fact>
    Public Sub RefusedRecipients_PartialFailureStillSends()
        ' One refused recipient out of two: Send still returns True, one MailboxUnavailable error
        ' is raised, and only the good address is delivered.
        Assert.True(NewMail("good@example.com;bad@example.com").Send())
        Assert.Contains("bad@example.com", Assert.Single(Failed))
        Assert.Equal(Failed, Failed2)
        Assert.Equal({SmtpStatusCode.MailboxUnavailable}, Errors)
        Assert.Equal(1, Successes)
        Assert.Equal({"good@example.com"}, Assert.Single(Server.Messages).Recipients)

        ' When every recipient is refused, Send returns False and no success event is raised.
        Assert.False(NewMail("bad@example.com").Send())
        Assert.Equal(0, Successes)
        Assert.Single(Failed)

        Assert.True(NewMail("good@example.com;bad1@example.com;bad2@example.com").Send())
        Assert.Equal(2, Failed.Length)
        Assert.Equal(Failed, Failed2)
        ' Each refused address must be named in LastErrorMessage.
        Assert.Contains("bad1@example.com", Mail.LastErrorMessage)
        Assert.Contains("bad2@example.com", Mail.LastErrorMessage)
        Assert.Equal(1, Successes)

        Assert.False(NewMail("bad1@example.com;bad2@example.com").Send())
        Assert.Equal(2, Failed.Length)
        Assert.Equal(0, Successes)
    End Sub

    <Theory>
    <InlineData("a@example.com;", "")>
    <InlineData("a@example.com", "missing-file.txt")>
    Public Sub SetupErrors_ReachTheCallerWithCodeZero(recipient As String, attachment As String)
        NewMail(recipient).Attachment = attachment
        ' Send is expected to throw, yet to raise SMTPExceptionNET with code 0 first and to keep
        ' the exception message in LastErrorMessage.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() Mail.Send())
        Assert.Equal({CType(0, SmtpStatusCode)}, Errors)
        Assert.Equal(ex.Message, Mail.LastErrorMessage)
        Assert.Equal(0, Successes)
        Assert.Empty(Server.Messages)
    End Sub

    <Fact>
    Public Sub NoServer_ReturnsFalseWithGeneralFailure()
        ' FreePort yields a port with no listener, so the connection fails and GeneralFailure is
        ' expected.
        Assert.False(NewMail("a@example.com", TestSmtpServer.FreePort()).Send())
        Assert.Equal({SmtpStatusCode.GeneralFailure}, Errors)
        Assert.NotEmpty(Mail.LastErrorMessage)
    End Sub

    <Fact>
    Public Sub Authentication_RightPasswordDeliversWrongOneFails()
        Using authServer As New TestSmtpServer("user", "secret")
            With NewMail("a@example.com", authServer.Port)
                .UseAuthentication = True
                .Username = "user"
                .Password = "secret"
                Assert.True(.Send())
            End With
            Assert.Equal("user", Assert.Single(authServer.Messages).User)

            With NewMail("a@example.com", authServer.Port)
                .UseAuthentication = True
                .Username = "user"
                .Password = "wrong"
                ' A wrong password must make Send return False and leave only the first message
                ' stored.
                Assert.False(.Send())
            End With
            Assert.NotEmpty(Errors)
            Assert.Single(authServer.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub UseSSL_DeliversOverStartTls()
        Using key = RSA.Create(2048)
            ' The self-signed certificate for CN=localhost is valid from yesterday to tomorrow, so
            ' the current time is always inside its validity.
            Dim request As New CertificateRequest("CN=localhost", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            ' The PFX round trip gives a certificate that carries its private key for the server
            ' to present.
            Dim certificate = X509CertificateLoader.LoadPkcs12(
                request.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddDays(1)).Export(X509ContentType.Pfx), Nothing)
            Using tlsServer As New TestSmtpServer(certificate:=certificate)
                ' Default validation rejects a self-signed certificate, so only this certificate
                ' is accepted, matched by its hash; Finally restores the default for other tests.
                ServicePointManager.ServerCertificateValidationCallback = Function(s, c, ch, errs) c.GetCertHashString() = certificate.GetCertHashString()
                Try
                    With NewMail("a@example.com", tlsServer.Port)
                        .UseSSL = True
                        Assert.True(.Send())
                    End With
                Finally
                    ServicePointManager.ServerCertificateValidationCallback = Nothing
                End Try
                Assert.Single(tlsServer.Messages)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub IsValidEmailAddress_AcceptsAddressesOnly()
        Assert.True(clsSendMail.IsValidEmailAddress("a@example.com"))
        ' The display-name form is accepted, while an empty string, Nothing and plain text are
        ' rejected.
        Assert.True(clsSendMail.IsValidEmailAddress("Ann <a@example.com>"))
        Assert.False(clsSendMail.IsValidEmailAddress(""))
        Assert.False(clsSendMail.IsValidEmailAddress(Nothing))
        Assert.False(clsSendMail.IsValidEmailAddress("not an address"))
    End Sub
End Class
