' SMTP stand-in for the tests and the example: a small server on the SmtpServer package that
' accepts AUTH only for the configured user and password and delivers each message into the
' Maildir inbox that Dovecot serves, so that a sent mail is found again over IMAP.
' Settings come from the environment: SMTP_PORT, MAIL_USER, MAIL_PASSWORD, MAILDIR.
Imports System.Buffers
Imports System.IO
Imports System.Threading
Imports SmtpServer
Imports SmtpServer.Authentication
Imports SmtpServer.Protocol
Imports SmtpServer.Storage

Module Program
    Class ConfiguredUserAuthenticator
        Implements IUserAuthenticator

        Public Function AuthenticateAsync(context As ISessionContext, user As String, password As String, cancellationToken As CancellationToken) As Task(Of Boolean) Implements IUserAuthenticator.AuthenticateAsync
            Return Task.FromResult(user = Environment.GetEnvironmentVariable("MAIL_USER") AndAlso password = Environment.GetEnvironmentVariable("MAIL_PASSWORD"))
        End Function
    End Class

    Class MaildirStore
        Inherits MessageStore

        Public Overrides Async Function SaveAsync(context As ISessionContext, transaction As IMessageTransaction, buffer As ReadOnlySequence(Of Byte), cancellationToken As CancellationToken) As Task(Of SmtpResponse)
            ' Maildir delivery: write under tmp/, then rename into new/.
            Dim maildir = Environment.GetEnvironmentVariable("MAILDIR")
            Dim name = $"{DateTimeOffset.UtcNow.ToUnixTimeSeconds()}.{Guid.NewGuid():N}.smtpstub"
            Dim tmpPath = Path.Combine(maildir, "tmp", name)
            Await File.WriteAllBytesAsync(tmpPath, buffer.ToArray(), cancellationToken)
            File.Move(tmpPath, Path.Combine(maildir, "new", name))
            Return SmtpResponse.Ok
        End Function
    End Class

    Sub Main()
        Dim options = New SmtpServerOptionsBuilder().ServerName("localhost").Endpoint(
            Sub(b As EndpointDefinitionBuilder) b.Endpoint(New System.Net.IPEndPoint(System.Net.IPAddress.Loopback, CInt(Environment.GetEnvironmentVariable("SMTP_PORT")))).AuthenticationRequired(True).AllowUnsecureAuthentication(True)).Build()
        Dim services As New SmtpServer.ComponentModel.ServiceProvider()
        services.Add(New ConfiguredUserAuthenticator())
        services.Add(New MaildirStore())
        Console.WriteLine("SMTP stand-in listening on port " & Environment.GetEnvironmentVariable("SMTP_PORT"))
        Dim server As New SmtpServer.SmtpServer(options, services)
        server.StartAsync(CancellationToken.None).Wait()
    End Sub
End Module
