' Sending, searching and moving mail against the stand-in servers that stubs/run-servers.sh starts and names in the environment.
Public Class MailServerTests
    Private ReadOnly Tools As New MailKitTools()
    Private ReadOnly Host As String = Environment.GetEnvironmentVariable("MAIL_HOST")
    Private ReadOnly User As String = Environment.GetEnvironmentVariable("MAIL_USER")
    Private ReadOnly Password As String = Environment.GetEnvironmentVariable("MAIL_PASSWORD")
    Private ReadOnly Address As String = Environment.GetEnvironmentVariable("MAIL_ADDRESS")
    Private ReadOnly ImapPort As Integer = CInt(Environment.GetEnvironmentVariable("IMAP_PORT"))
    ''' <summary>
    ''' CInt on these variables runs at construction, so a missing port fails every test of this
    ''' class.
    ''' </summary>
    Private ReadOnly SmtpPort As Integer = CInt(Environment.GetEnvironmentVariable("SMTP_PORT"))
    ' Mail outlives a test in the shared Maildir: each test marks its own with a token.
    Private ReadOnly Token As String = "tok" & Guid.NewGuid().ToString("N")

    ''' <summary>
    ''' from defaults to the account's own address, with no display name, no receipt request and no
    ''' copies.
    ''' </summary>
    Private Sub Send(subject As String, body As String, Optional from As String = Nothing, Optional attach As String = "")
        Tools.SMTPSend(Address, subject, body, If(from, Address), "", Host, User, Password, attach, False, "", "", SmtpPort)
    End Sub

    ''' <summary>
    ''' Searches from yesterday on, so mail sent just after midnight is still found, and the text
    ''' defaults to this test's token.
    ''' </summary>
    Private Function Search(Optional from As String = "", Optional text As String = Nothing, Optional attach As String = "") As COMMessages
        Return Tools.IMAPSearchInbox(Today.AddDays(-1), from, If(text, Token), attach, Host, User, Password, ImapPort)
    End Function

    ''' <summary>
    ''' File names include the token, so attachment names are unique across tests; the files stay in
    ''' the temp folder.
    ''' </summary>
    Private Function WriteFile(name As String, content As String) As String
        Dim filePath = Path.Combine(Path.GetTempPath(), name)
        File.WriteAllText(filePath, content)
        Return filePath
    End Function

    <Fact>
    Public Sub SMTPSend_SendsHtmlMailWithAttachmentsCopiesAndReceiptRequest()
        ' SMTPSend takes several attachments as one string of paths separated by ";".
        Dim files = WriteFile(Token & "-a.xml", "<a/>") & ";" & WriteFile(Token & "-b.txt", "b")
        Tools.SMTPSend(Address, "Html " & Token, "<p>Hello</p>", Address, "Sender Name", Host, User, Password, files, True, "cc@localhost", "bcc@localhost", SmtpPort)

        ' Assert.Single holds only because the token keeps other tests' mail out of the search.
        Dim message = Assert.Single(Search())
        Assert.Equal("Sender Name", message.From.Mailboxes.Single().Name)
        Assert.Equal("<p>Hello</p>", message.HtmlBody)
        Assert.Equal({Token & "-a.xml", Token & "-b.txt"}, message.Attachments.Select(Function(a) DirectCast(a, MimePart).FileName))
        Assert.Equal("cc@localhost", message.Cc.Mailboxes.Single().Address)
        ' Bcc recipients receive the mail, but the header is not delivered.
        Assert.Empty(message.Bcc)
        ' The True receipt flag adds Disposition-Notification-To with the sender's address.
        Assert.Contains(Address, message.Headers(HeaderId.DispositionNotificationTo))
        ' Opening with FileShare.None throws IOException unless SMTPSend has released its handle
        ' on the attachment.
        File.Open(files.Split(";"c)(0), FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
    End Sub

    <Fact>
    Public Sub SMTPSend_PlainBodyWithoutReceiptRequest()
        Send("Plain " & Token, "Hello")
        Dim message = Assert.Single(Search())
        Assert.Equal("Hello", message.TextBody)
        ' A body sent without markup comes back only as text.
        Assert.Null(message.HtmlBody)
        Assert.False(message.Headers.Contains(HeaderId.DispositionNotificationTo))
    End Sub

    <Fact>
    Public Sub WrongPassword_SMTPSendAndIMAPOpenThrow()
        ' The stub server accepts only the environment's user and password, so both protocols
        ' reject "wrong" with AuthenticationException.
        Assert.Throws(Of Security.AuthenticationException)(Sub() Tools.SMTPSend(Address, Token, "x", Address, "", Host, User, "wrong", "", False, "", "", SmtpPort))
        Assert.Throws(Of Security.AuthenticationException)(Function() Tools.IMAPOpen(Host, User, "wrong", ImapPort))
    End Sub

    <Fact>
    Public Sub IMAPSearchInbox_EachCriterionFindsItsMailsInDateOrder()
        ' The sender address contains the token, so the from search below matches only this mail.
        Send("One " & Token, "first", "other-" & Token & "@localhost")
        ' Date headers have a resolution of one second; waiting just over a second keeps the three
        ' dates strictly increasing, which the assertion below needs.
        Threading.Thread.Sleep(1100)
        Send("Two " & Token, "needle" & Token, attach:=WriteFile("inv-" & Token & ".xml", "<i/>"))
        Threading.Thread.Sleep(1100)
        Send("Three " & Token, "third")

        Dim all = Search()
        ' Results come back in date order, oldest first.
        Assert.Equal({"One", "Two", "Three"}, all.Select(Function(m) m.Subject.Split(" "c)(0)))
        Assert.True(all(0).Date < all(1).Date AndAlso all(1).Date < all(2).Date)
        Assert.Equal("One " & Token, Search(from:="other-" & Token).Single().Subject)
        Assert.Equal("Two " & Token, Search(text:="needle" & Token).Single().Subject)

        Dim client = Tools.IMAPOpen(Host, User, Password, ImapPort)
        ' Matches the token text and has an attached message and a nameless attachment but no file
        ' named after the token, so the attachment search below must still return only "Two".
        Dim forward As New MimeMessage() With {.Subject = "Four " & Token, .Body = New Multipart("mixed") From {New TextPart("plain") With {.Text = "fwd"}, New MessagePart() With {.Message = New MimeMessage(), .IsAttachment = True}, New MimePart() With {.IsAttachment = True}}}
        ' Appended directly to the inbox, bypassing SMTP.
        DirectCast(Tools.IMAPGetInbox(client), IMailFolder).Append(forward)
        Tools.IMAPClose(client)
        Assert.Equal("Two " & Token, Search(attach:="inv-" & Token).Single().Subject)
    End Sub

    <Fact>
    Public Sub IMAPGetFolder_AndIMAPMoveMessageToFolder()
        Send("Move " & Token, "x")
        Dim client = Tools.IMAPOpen(Host, User, Password, ImapPort)
        Try
            ' The root of the personal namespace lists top-level folders, where the folder must
            ' not appear.
            Dim rootFolder As IMailFolder = client.GetFolder(client.PersonalNamespaces(0))
            ' With False, a missing folder throws and is not created, as the next line checks.
            Assert.Throws(Of FolderNotFoundException)(Function() Tools.IMAPGetFolder(client, "Missing" & Token, False))
            Assert.DoesNotContain(rootFolder.GetSubfolders(), Function(f) f.Name = "Missing" & Token)

            Dim folder As IMailFolder = Tools.IMAPGetFolder(client, "Moved" & Token, True)
            ' With False, an existing folder is found again under the same full name.
            Assert.Equal(folder.FullName, DirectCast(Tools.IMAPGetFolder(client, "Moved" & Token, False), IMailFolder).FullName)
            ' This overload reuses the open client and takes a SearchQuery plus the attachment
            ' filter.
            Dim message As MimeMessage = Tools.IMAPSearchInbox(client, SearchQuery.SubjectContains(Token), "").Single()
            Tools.IMAPMoveMessageToFolder(Tools.IMAPGetInbox(client), message, folder)

            ' The inbox no longer holds the mail, so it was moved, not copied.
            Assert.Empty(Tools.IMAPSearchInbox(client, SearchQuery.SubjectContains(Token), ""))
            ' The folder has to be opened before its messages can be read.
            folder.Open(FolderAccess.ReadOnly)
            Assert.Equal(message.MessageId, folder.GetMessage(folder.Search(SearchQuery.All).Single()).MessageId)
        Finally
            ' Closes the connection even when an assertion fails.
            Tools.IMAPClose(client)
        End Try
    End Sub
End Class
