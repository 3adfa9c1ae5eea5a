' The caller's part of a script or an Office macro: every library object is held as Object and
' called late-bound, as COM would. The mail servers are the ones stubs/run-servers.sh names.
Module Program
    Sub Main()
        Dim host = Environment.GetEnvironmentVariable("MAIL_HOST")
        Dim user = Environment.GetEnvironmentVariable("MAIL_USER")
        Dim password = Environment.GetEnvironmentVariable("MAIL_PASSWORD")
        Dim address = Environment.GetEnvironmentVariable("MAIL_ADDRESS")
        Dim imapPort = CInt(Environment.GetEnvironmentVariable("IMAP_PORT"))
        ' Held as Object, so member names and argument counts are only checked at run time, and a
        ' mismatch fails at the call rather than at build time.
        Dim tools As Object = New MailKitTools()

        ' The timestamp has a resolution of one second and makes both the subject and the file
        ' name unique per run, so the search by subject below finds only this run's mail.
        Dim number = Now.ToString("yyyyMMddHHmmss")
        Dim invoicePath = Path.Combine(Path.GetTempPath(), "invoice-" & number & ".xml")
        ' The Cedente children and Importo written here are read back at the end, from the
        ' document that arrives over IMAP.
        File.WriteAllText(invoicePath, "<Fattura><Cedente><IdPaese>IT</IdPaese><PartitaIva>01234567890</PartitaIva><Denominazione>Ditta Esempio</Denominazione></Cedente><Numero>" & number & "</Numero><Importo>123.45</Importo></Fattura>")
        ' Positional arguments: to, subject, HTML body, from address, sender display name, host,
        ' user, password, attachment path, no receipt request, empty cc and bcc, then the port.
        tools.SMTPSend(address, "Invoice " & number, "<p>Invoice attached</p>", address, "Accounts", host, user, password, invoicePath, False, "", "", CInt(Environment.GetEnvironmentVariable("SMTP_PORT")))
        Console.WriteLine("Sent: Invoice " & number & " with " & invoicePath)

        ' Arguments: received since today, no sender filter, text to match, and a substring that
        ' an attachment's file name must contain.
        Dim messages As Object = tools.IMAPSearchInbox(Today, "", "Invoice " & number, "invoice-", host, user, password, imapPort)
        Console.WriteLine("Found: " & messages.Count & " message(s)")
        ' Takes the first hit; if the mail has not arrived yet, the result is empty and this index
        ' throws.
        Dim message As Object = messages(0)
        ' Date comes back as a Date and other properties as text, so the concatenation converts
        ' the Date.
        Console.WriteLine("Subject: " & tools.GetMessagePropertyValue(message, "Subject") & ", date: " & tools.GetMessagePropertyValue(message, "Date"))
        Dim attachments As Object = tools.GetMessageAttachments(message, ".xml")
        For Each attachment As Object In attachments
            Console.WriteLine("Attachment: " & tools.GetAttachmentDocumentFileName(attachment))
        Next

        ' The same call reads plain XML and an enveloping .p7m signature, returning the parsed
        ' document in both cases.
        Dim document As Object = tools.GetAttachmentDocument(attachments(0))
        ' The first Cedente node is kept, because its IdPaese, PartitaIva and Denominazione also
        ' fill the QR payload below.
        Dim seller As Object = tools.FindAttachDocNodes(document, "Cedente")(0)
        Dim amount = tools.GetAttachDocNodeValue(tools.FindAttachDocNodes(document, "Fattura")(0), "Importo")
        Console.WriteLine("Importo: " & amount & ", Denominazione: " & tools.GetAttachDocNodeValue(seller, "Denominazione"))
        Dim savePath = Path.Combine(Path.GetTempPath(), "saved-" & number & ".xml")
        ' Writes the XML document itself, not the raw attachment bytes, so a signed attachment is
        ' saved unwrapped.
        tools.SaveAttachmentDocument(attachments(0), savePath)
        Console.WriteLine("Saved: " & savePath & ": " & File.ReadAllText(savePath).Length & " characters")

        ' A separate connection that the caller owns; IMAPClose below must run, and the search on
        ' the last line opens its own.
        Dim client As Object = tools.IMAPOpen(host, user, password, imapPort)
        ' True creates the folder when it is missing; with False a missing folder throws
        ' FolderNotFoundException.
        Dim folder As Object = tools.IMAPGetFolder(client, "Invoices", True)
        tools.IMAPMoveMessageToFolder(tools.IMAPGetInbox(client), message, folder)
        tools.IMAPClose(client)
        ' After the move, an empty attachment filter still matches the subject, so 0 is expected
        ' here.
        Console.WriteLine("Moved to " & folder.FullName & "; left in the inbox: " & tools.IMAPSearchInbox(Today, "", "Invoice " & number, "", host, user, password, imapPort).Count)

        Dim qr As Object = New QrCode()
        qr.DataGenerazioneQrCode = DateTimeOffset.Now
        qr.DatiAnagrafici = New DatiAnagrafici()
        qr.DatiAnagrafici.IdPaese = tools.GetAttachDocNodeValue(seller, "IdPaese")
        qr.DatiAnagrafici.PartitaIva = tools.GetAttachDocNodeValue(seller, "PartitaIva")
        qr.DatiAnagrafici.Denominazione = tools.GetAttachDocNodeValue(seller, "Denominazione")
        ' Nazione is copied from IdPaese, because the invoice carries no separate address country.
        qr.DatiAnagrafici.DomicilioFiscale = New DomicilioFiscale() With {.Nazione = qr.DatiAnagrafici.IdPaese}
        qr.Sdi = New Sdi() With {.IndirizzoPec = address}
        ' The JSON keys are the short names that QrCode declares, and the Now value keeps its
        ' local offset.
        Console.WriteLine("QR JSON: " & Newtonsoft.Json.JsonConvert.SerializeObject(qr))
    End Sub
End Module
