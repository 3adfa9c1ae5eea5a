' Attachments, message properties, XML documents and the QR payload, on messages and data built in the tests.
Public Class DocumentTests
    ''' <summary>
    ''' xUnit builds a new class instance for each test, so each test gets its own tools object.
    ''' </summary>
    Private ReadOnly Tools As New MailKitTools()
    ''' <summary>
    ''' Has no whitespace, so that DisableFormatting output compares exactly, and two Linea
    ''' elements, of which only the first has a Prezzo.
    ''' </summary>
    Private Const Invoice As String = "<Fattura><Linea><Prezzo>10.00</Prezzo></Linea><Linea><Descrizione>Servizio</Descrizione></Linea></Fattura>"

    ''' <summary>
    ''' The content type is generic, so the file name is the only marker of what the attachment
    ''' holds.
    ''' </summary>
    Private Shared Function Attachment(fileName As String, content As Byte()) As MimePart
        Return New MimePart("application", "octet-stream") With {.FileName = fileName, .Content = New MimeContent(New MemoryStream(content))}
    End Function

    ''' <summary>
    ''' Signs with a throwaway self-signed RSA certificate valid from one day back to one day ahead;
    ''' with detached False the content is embedded, as in a .p7m file, and with True it is left
    ''' out.
    ''' </summary>
    Private Shared Function Sign(content As Byte(), detached As Boolean) As Byte()
        Using key = RSA.Create(2048)
            Dim certificate = New X509Certificates.CertificateRequest("CN=Signer", key, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1).CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddDays(1))
            Dim cms As New SignedCms(New ContentInfo(content), detached)
            cms.ComputeSignature(New CmsSigner(certificate))
            Return cms.Encode()
        End Using
    End Function

    <Fact>
    Public Sub GetMessageAttachments_FiltersByNameAndLooksInsideAttachedMessages()
        Dim inner As New MimeMessage()
        inner.Body = New Multipart("mixed") From {New TextPart("plain") With {.Text = "inner"}, Attachment("inner-invoice.xml", {1})}
        Dim message As New MimeMessage()
        message.Body = New Multipart("mixed") From {New TextPart("plain") With {.Text = "outer"}, Attachment("outer-invoice.xml", {1}), Attachment("note.txt", {1}), New MessagePart() With {.Message = inner}, New MimePart() With {.IsAttachment = True}}

        ' The filter matches part of the file name: note.txt is dropped, and the attachment inside
        ' the attached message follows the outer one in order.
        Assert.Equal({"outer-invoice.xml", "inner-invoice.xml"}, Tools.GetMessageAttachments(message, "invoice").Select(Function(a) a.FileName))
        ' With no filter, four parts are expected from this same body.
        Assert.Equal(4, Tools.GetMessageAttachments(message).Count)
    End Sub

    <Fact>
    Public Sub GetMessagePropertyValue_DateAsDateRestAsText()
        Dim message As New MimeMessage() With {.Subject = "Subject text", .Date = New DateTimeOffset(2026, 5, 4, 10, 20, 30, TimeSpan.FromHours(2))}
        ' A +02:00 header value comes back as a Date with the same wall-clock time and the offset
        ' dropped.
        Assert.Equal(Of Object)(New Date(2026, 5, 4, 10, 20, 30), Tools.GetMessagePropertyValue(message, "Date"))
        Assert.Equal(Of Object)("Subject text", Tools.GetMessagePropertyValue(message, "Subject"))
        ' A missing header gives an empty string, not Nothing.
        Assert.Equal(Of Object)("", Tools.GetMessagePropertyValue(New MimeMessage(), "InReplyTo"))
    End Sub

    <Fact>
    Public Sub GetAttachmentDocument_ReadsPlainAndSignedXmlAndRefusesDetachedSignature()
        Dim xml = Encoding.UTF8.GetBytes(Invoice)
        Dim plain = Attachment("invoice.xml", xml)
        Dim signed = Attachment("invoice.xml.p7m", Sign(xml, False))
        Assert.Equal(Invoice, Tools.GetAttachmentDocument(plain).Element.ToString(SaveOptions.DisableFormatting))
        Assert.Equal(Invoice, Tools.GetAttachmentDocument(signed).Element.ToString(SaveOptions.DisableFormatting))
        ' The extra True argument makes a signed blob be unwrapped even though its name ends in
        ' .bin.
        Assert.Equal(Invoice, Tools.GetAttachmentDocument(Attachment("invoice.bin", Sign(xml, False)), True).Element.ToString(SaveOptions.DisableFormatting))
        ' The .p7m name appears only in Content-Disposition and is still enough to trigger
        ' unwrapping.
        Dim namedInDisposition As New MimePart() With {.ContentDisposition = New ContentDisposition(ContentDisposition.Attachment) With {.FileName = "invoice.xml.p7m"}, .Content = signed.Content}
        Assert.Equal(Invoice, Tools.GetAttachmentDocument(namedInDisposition).Element.ToString(SaveOptions.DisableFormatting))
        ' A detached signature carries no content to read, so the call throws instead of returning
        ' an empty document.
        Assert.Throws(Of InvalidOperationException)(Function() Tools.GetAttachmentDocument(Attachment("invoice.xml.p7m", Sign(xml, True))))
        ' The reported name is the attachment's own, with .p7m kept.
        Assert.Equal("invoice.xml.p7m", Tools.GetAttachmentDocumentFileName(signed))

        Dim savePath = Path.GetTempFileName()
        ' The saved file holds the unwrapped XML, which XDocument.Load parses back to the original
        ' text.
        Tools.SaveAttachmentDocument(signed, savePath)
        Assert.Equal(Invoice, XDocument.Load(savePath).ToString(SaveOptions.DisableFormatting))
    End Sub

    <Fact>
    Public Sub FindAttachDocNodes_AndNodeValuesAndNames()
        Dim document = Tools.GetAttachmentDocument(Attachment("invoice.xml", Encoding.UTF8.GetBytes(Invoice)))
        ' A name finds elements at any depth, and the two Linea elements come back in document
        ' order.
        Dim lines = Tools.FindAttachDocNodes(document, "Linea")
        Assert.Equal(2, lines.Count)
        Assert.Equal("10.00", Tools.GetAttachDocNodeValue(lines(0), "Prezzo"))
        ' A missing child element gives an empty string, not an error.
        Assert.Equal("", Tools.GetAttachDocNodeValue(lines(1), "Prezzo"))
        Assert.Equal("Linea", Tools.GetAttachDocNodeName(lines(1)))
        Assert.Equal("Fattura", Tools.GetAttachDocNodeName(document))

        ' An empty name returns direct children, so on the document it yields only the root, and
        ' on the root its two Linea children.
        Dim root = Tools.FindAttachDocNodes(document, "").Single()
        Assert.Equal({"Linea", "Linea"}, Tools.FindAttachDocNodes(root, "").Select(Function(n) Tools.GetAttachDocNodeName(n)))
    End Sub

    <Fact>
    Public Sub QrCode_JsonUsesPropertyKeysAndKeepsUtcOffset()
        Dim qr As New QrCode With {
            .DataGenerazioneQrCode = New DateTimeOffset(2026, 5, 4, 10, 20, 30, TimeSpan.FromHours(2)),
            .DatiAnagrafici = New DatiAnagrafici With {.IdPaese = "IT", .CodiceFiscale = "CF1", .PartitaIva = "PI1", .Denominazione = "Ditta",
                .DomicilioFiscale = New DomicilioFiscale With {.Provincia = "RM", .Cap = "00100", .Comune = "Roma", .Indirizzo = "Via 1", .Nazione = "IT"}},
            .Sdi = New Sdi With {.IndirizzoPec = "pec@localhost", .CodiceSdI = "ABC1234"}}
        Dim json = JsonConvert.SerializeObject(qr)
        ' Pins the key names, their order and the timestamp, which is written with its +02:00
        ' offset rather than converted to UTC.
        Assert.Equal("{""anag"":{""naz"":""IT"",""cf"":""CF1"",""piva"":""PI1"",""denom"":""Ditta"",""domFisc"":{""prov"":""RM"",""cap"":""00100"",""com"":""Roma"",""ind"":""Via 1"",""naz"":""IT""}},""dtGenQr"":""2026-05-04T10:20:30+02:00"",""SDI"":{""pec"":""pec@localhost"",""cod"":""ABC1234""}}", json)
        ' A round trip reproduces the same text, so the keys map both ways and the offset survives
        ' deserialization.
        Assert.Equal(json, JsonConvert.SerializeObject(JsonConvert.DeserializeObject(Of QrCode)(json)))
    End Sub
End Class
