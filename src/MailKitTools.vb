Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports MailKit
Imports MailKit.Search
Imports MimeKit
Imports System.Xml.Linq
Imports System.Security.Cryptography.Pkcs

' -----------------------------------------------------
' REQUIRES:
'	MailKit
' -----------------------------------------------------
<ComClass()>
Public Class MailKitTools

    ''' <summary>
    ''' Sends one message and returns True once Send completes; connect, authentication and send
    ''' failures surface as exceptions, never as False. The body is HTML only when its text starts
    ''' with "&lt;" (e.g. "&lt;p&gt;Hi&lt;/p&gt;" is HTML, "Hi" is plain text).
    ''' </summary>
    Public Function SMTPSend (p_sDestination_Email As String, p_sSubject As String, p_sBody As String, ByVal p_sSource_EMail As String, ByVal p_sSource_Name As String, p_sSMTP_Host As String, p_sSMTP_AuthUser As String, p_sSMTP_AuthPwd As String, Optional p_sAttachFile As String = "", Optional p_bConfirmReq As Boolean = False, Optional p_sCC As String = "", Optional p_sBCC As String = "", Optional p_nSMTP_Port As Integer = 465) As Boolean
        Dim bodyPart As New TextPart(If(p_sBody.StartsWith("<"), MimeKit.Text.TextFormat.Html, MimeKit.Text.TextFormat.Plain)) With {.Text = p_sBody}
        Dim email As New MimeMessage()
        email.To.Add(New MailboxAddress("", p_sDestination_Email))
        ' The display name is set only when a source name is given; otherwise the sender is the
        ' bare address.
        If p_sSource_Name<>"" Then
            email.From.Add(New MailboxAddress(p_sSource_Name, p_sSource_EMail))
        Else
            email.From.Add(New MailboxAddress("", p_sSource_EMail))
        End If
        ' Add CC and BCC (Carbon Copy)
        If p_sCC <> "" Then
            ' The whole CC string becomes the address of a single mailbox; BCC below is handled
            ' the same way.
            email.Cc.Add(New MailboxAddress("", p_sCC))
        End If
        If p_sBCC <> ""
            email.Bcc.Add(New MailboxAddress("", p_sBCC))
        End If

        email.Subject = p_sSubject
        ' Asks the recipient's mail client for a read receipt, sent to the formatted From list.
        If p_bConfirmReq Then email.Headers.Add(HeaderId.DispositionNotificationTo, email.From.ToString())
        
        ' Attach file if necessary
        If p_sAttachFile <> "" Then
            ' In the multipart/mixed body the attachments are added first and the text body last,
            ' so the body is the final part.
            Dim multipart As New Multipart("mixed")
            'If you want to attach more files, separate the filepath by ';'
            Dim files = Split(p_sAttachFile, ";")
            ' Each path is read fully into memory here, before any connection is opened. For
            ' example, "a.pdf;b.xml" gives two attachments, and a missing file throws before the
            ' server is contacted.
            For Each attachFile In files
                Dim attachment As New MimePart()
                attachment.Content = New MimeContent(New MemoryStream(File.ReadAllBytes(attachFile)), ContentEncoding.Default)
                attachment.ContentDisposition = New ContentDisposition(ContentDisposition.Attachment)
                attachment.ContentTransferEncoding = ContentEncoding.Base64
                ' Only the file name, without its directory, is shown to the recipient.
                attachment.FileName = Path.GetFileName(attachFile)
                multipart.Add(attachment)                
            Next

            ' add the text body part
            multipart.Add(bodyPart)

            ' set the multipart/mixed as the message body
            email.Body = multipart
        Else
            email.Body = bodyPart
        End If

        Dim client = New MailKit.Net.Smtp.SmtpClient()
        ' Auto lets MailKit choose the TLS mode from the port. With the default 465 the socket is
        ' encrypted from the start.
        client.Connect(p_sSMTP_Host, p_nSMTP_Port, MailKit.Security.SecureSocketOptions.Auto)
        ' Connect stays outside the Try, so a failed connection never reaches the Disconnect call.
        Try
            client.Authenticate(p_sSMTP_AuthUser, p_sSMTP_AuthPwd)
            client.Send(email)
        Finally
            ' Disconnect errors are swallowed so they cannot replace an exception thrown by
            ' Authenticate or Send.
            Try
                client.Disconnect(True)
            Catch
            End Try
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns a connected, authenticated client typed as Object for COM callers. The caller owns
    ''' it and must release it through IMAPClose. The connection uses SSL from the start (default
    ''' port 993).
    ''' </summary>
    Public Function IMAPOpen(p_sIMAP_Host As String, p_sIMAP_AuthUser As String, p_sIMAP_AuthPwd As String, Optional p_nIMAP_Port As Integer = 993) As Object
        Dim client As New MailKit.Net.Imap.ImapClient
        client.Connect(p_sIMAP_Host, p_nIMAP_Port, True)
        Try
            client.Authenticate(p_sIMAP_AuthUser, p_sIMAP_AuthPwd)
        Catch ex As Exception
            ' If authentication fails, the client is disconnected before the exception is
            ' rethrown, so no open connection is left behind.
            IMAPClose(client)
            Throw ex
        End Try

        Return client
    End Function
    ''' <summary>
    ''' Disconnect is late-bound, and any failure, including an object that is not a client, is
    ''' ignored.
    ''' </summary>
    Public Sub IMAPClose(p_objClient As Object)
        Try
            p_objClient.Disconnect(True)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Opens its own connection and builds the query, then delegates to the other overload and
    ''' closes the connection in Finally. Empty strings skip their filters. For example, from "bank"
    ''' and text "invoice" give DeliveredAfter AND From contains "bank" AND (Subject contains
    ''' "invoice" OR Body contains "invoice").
    ''' </summary>
    Public Function IMAPSearchInbox(p_dtAfterDate As Date, p_sContainsFrom as string, p_sContainsText as String, p_sContainsAttach as string, p_sIMAP_Host As String, p_sIMAP_AuthUser As String, p_sIMAP_AuthPwd As String, Optional p_nIMAP_Port As Integer = 993) As COMMessages
        Dim client = DirectCast(IMAPOpen(p_sIMAP_Host, p_sIMAP_AuthUser, p_sIMAP_AuthPwd, p_nIMAP_Port), MailKit.Net.Imap.ImapClient)
        Try
            Dim myQuery As SearchQuery = SearchQuery.DeliveredAfter(p_dtAfterDate)
            If p_sContainsFrom <> ""
                myQuery = myQuery.And (SearchQuery.FromContains(p_sContainsFrom))
            End If
            If p_sContainsText <> ""
                myQuery = myQuery.And (SearchQuery.SubjectContains(p_sContainsText).Or (SearchQuery.BodyContains(p_sContainsText)))
            End If
            ' The other overload downloads every message and materialises the array before Finally
            ' closes the client, so the returned MimeMessage objects stay usable.
            Return IMAPSearchInbox( client, myQuery, p_sContainsAttach) 
        Finally
            IMAPClose(client)
        End Try
    End Function
    ''' <summary>
    ''' Runs the search on the server and downloads each matching UID with one GetMessage call. The
    ''' attachment-name filter is then applied locally, and results are sorted by Date, oldest
    ''' first.
    ''' </summary>
    Public Function IMAPSearchInbox(p_objClient As Object, p_objQuery As Object, p_sContainsAttach as string) As COMMessages
        Dim myInbox = DirectCast(IMAPGetInbox(p_objClient), MailKit.IMailFolder)
        If p_sContainsAttach <> "" 
            ' The file-name match is a case-sensitive substring test. A part with no file name
            ' counts as "", so it never matches a non-empty filter.
            Dim results = (From uid In myInbox.Search(DirectCast(p_objQuery, SearchQuery)) Let msg = myInbox.GetMessage(uid) Where msg.Attachments?.OfType(Of MimePart)().FirstOrDefault(Function(att) If(att.FileName, "").Contains(p_sContainsAttach)) IsNot Nothing Select msg).OrderBy(Function(msg) msg.Date).ToArray()
            Return New COMMessages(results)
        Else
            Dim results = (From uid In myInbox.Search(DirectCast(p_objQuery, SearchQuery)) Let msg = myInbox.GetMessage(uid) Select msg).OrderBy(Function(msg) msg.Date).ToArray()
            Return New COMMessages(results)
        End If
    End Function
    ''' <summary>
    ''' The inbox is opened ReadWrite because IMAPMoveMessageToFolder needs a writable folder for
    ''' MoveTo.
    ''' </summary>
    Public Function IMAPGetInbox(p_objClient As Object) As Object
        Dim inbox = DirectCast(p_objClient.Inbox, MailKit.IMailFolder)
        inbox.Open(MailKit.FolderAccess.ReadWrite)
        Return inbox
    End Function
    ''' <summary>
    ''' Looks up the folder under the first personal namespace. FolderNotFoundException is caught
    ''' only when creation is requested; otherwise it propagates to the caller.
    ''' </summary>
    Public Function IMAPGetFolder(p_objClient As Object, p_sFolderName As String, Optional p_blnCreateIfNotExist As Boolean = False) As Object
        Dim personal = DirectCast(p_objClient.GetFolder(p_objClient.PersonalNamespaces(0)), MailKit.IMailFolder)
        Dim objMyFolder As MailKit.IMailFolder
        Try
            objMyFolder = personal.GetSubfolder(p_sFolderName)
        Catch ex As MailKit.FolderNotFoundException When p_blnCreateIfNotExist
            objMyFolder = personal.Create(p_sFolderName, True)
        End Try
        Return objMyFolder
    End Function
    Public Sub IMAPMoveMessageToFolder(p_objInbox As Object, p_objMessage As Object, p_objDestFolder As Object)
        ' Finds the message again by its Message-Id header inside the given folder, which must
        ' already be open. No match moves nothing, and several matches are all moved.
        Dim uidMoves As IList(Of MailKit.UniqueId) = p_objInbox.Search(SearchQuery.HeaderContains("Message-Id", p_objMessage.MessageId))
        If uidMoves.Count > 0 
            p_objInbox.MoveTo(uidMoves, p_objDestFolder)
        End If
    End Sub

    ''' <summary>
    ''' Collects MimePart attachments from the message, then recurses into every body part whose
    ''' media type is "message". For example, a mail with a.xml that forwards a mail carrying b.xml
    ''' returns a.xml, then b.xml. OfType(Of MimePart) leaves out embedded messages, so they are
    ''' reached only through the recursion.
    ''' </summary>
    Public Function GetMessageAttachments(p_objMessage As Object, Optional p_sContainsAttach as string = "") As COMAttachments
        Dim attachments As New List (Of MimePart)
        Dim objMessage As MimeMessage = DirectCast(p_objMessage, MimeMessage)
        If objMessage.Attachments IsNot Nothing AndAlso objMessage.Attachments.Count>0
            If p_sContainsAttach<>""
                attachments.AddRange (objMessage.Attachments.OfType(Of MimePart)().Where (Function (att) If(att.FileName, "").Contains (p_sContainsAttach)))
            Else
                attachments.AddRange (objMessage.Attachments.OfType(Of MimePart)())
            End If
        End If
        For Each body In objMessage.BodyParts.Where (Function (b) b.ContentType.MediaType.Equals ("message", StringComparison.CurrentCultureIgnoreCase))
            ' The name filter passes down unchanged, so nested attachments are filtered the same
            ' way.
            Dim bodyAttachments = GetMessageAttachments (DirectCast(body, MimeKit.MessagePart).Message, p_sContainsAttach).Items
            If bodyAttachments.Count>0 
                attachments.AddRange(bodyAttachments)
            End If
        Next
        Return New COMAttachments(attachments.ToArray())
    End Function

    ''' <summary>
    ''' Reads a public property by name through reflection (e.g. "Subject" or "Date").
    ''' DateTimeOffset values come back as their DateTime, without the offset. Nothing becomes "",
    ''' and every other value is returned as its ToString text.
    ''' </summary>
    Public Function GetMessagePropertyValue(p_objMessage As Object, p_sPropertyName As String) As Object
        Dim objValue = p_objMessage.GetType.GetProperty (p_sPropertyName).GetValue (p_objMessage)
        If TypeOf objValue Is DateTimeOffset Then
            Return ctype(objValue,DateTimeOffset).DateTime
        else
            Return If(objValue, "").ToString
        End If
    End Function


    ''' <summary>
    ''' A case-insensitive substring test, so "invoice.xml.p7m" gives True and a missing file name
    ''' gives False.
    ''' </summary>
    Protected Function AttachmentContainsP7M (p_objAttachment As MimePart) As Boolean
        Return If(p_objAttachment.FileName, "").IndexOf (".p7m", StringComparison.CurrentCultureIgnoreCase)<>-1
    End Function
    ''' <summary>
    ''' Content.Open yields the decoded content, without its transfer encoding. Signed parts are
    ''' buffered whole, decoded as CMS SignedData, and their embedded bytes are parsed as XML. Other
    ''' parts are parsed directly as XML, so non-XML content throws.
    ''' </summary>
    Public Function GetAttachmentDocument(p_objAttachment As Object, Optional p_blnForcePKCSDecode As Boolean = False) As COMElement
        Dim objAttachDocument As XDocument = Nothing
        Dim aPart As MimePart = DirectCast(p_objAttachment, MimePart)
        With aPart
            Using objAttachContent = .Content.Open
            If p_blnForcePKCSDecode OrElse AttachmentContainsP7M (aPart)
                'Is p7M-signed file
                Dim ms As New MemoryStream
                objAttachContent.CopyTo (ms)
                objAttachDocument = Xdocument.Load (New MemoryStream (ExtractP7M (ms.ToArray).ContentInfo.Content))
            Else
                'Is XML
                objAttachDocument = Xdocument.Load (objAttachContent)
            End If
            End Using
        End With
        Return New COMElement (objAttachDocument)
    End Function
    ''' <summary>
    ''' Strips any directory from the attachment's declared file name.
    ''' </summary>
    Public Function GetAttachmentDocumentFileName(p_objAttachment As Object) As String
        Dim aPart As MimePart = DirectCast(p_objAttachment, MimePart)
        Return Path.GetFileName (aPart.FileName)
    End Function
    ''' <summary>
    ''' The p7m check still applies because it follows the file name. XDocument.ToString writes the
    ''' XML without its declaration line.
    ''' </summary>
    Public Sub SaveAttachmentDocument(p_objAttachment As Object, p_sDestFilePath As String)
        Dim aXmlDoc = GetAttachmentDocument (p_objAttachment, False)
        ' If the file exists, a new one will be created (replacing the old one)
        Dim objFile As StreamWriter = File.CreateText (p_sDestFilePath)
        objFile.Write (aXmlDoc.Element.ToString())
        objFile.Close()
    End Sub
    ''' <summary>
    ''' Decode throws on data that is not valid CMS. Detached or empty content is rejected because
    ''' there is no embedded document to parse.
    ''' </summary>
    Protected Function ExtractP7M (signedData As Byte()) As SignedCms
        Dim cms = New SignedCms()
        cms.Decode (signedData)

        If cms.Detached OrElse cms.ContentInfo.Content.Length = 0 Then
            Throw New InvalidOperationException ("Cannot extract enveloped content from a detached signature.")
        End If

        Return cms
    End Function
    ''' <summary>
    ''' Accepts a COMElement or a raw XDocument/XElement. With a name, it returns every descendant
    ''' element at any depth whose name matches without a namespace. With an empty name, it returns
    ''' only the direct child elements.
    ''' </summary>
    Public Function FindAttachDocNodes (p_objAttachDocNode As Object, p_sNodeName As String) As COMElements
        Dim aContainer As XContainer = If(TypeOf p_objAttachDocNode Is COMElement, p_objAttachDocNode.Element, CType(p_objAttachDocNode, XContainer))
        If p_sNodeName <> ""
            Return New COMElements (aContainer.Descendants (p_sNodeName).ToArray)
        Else
            Return New COMElements ((From n In aContainer.Nodes Where TypeOf n Is XContainer Select DirectCast (n, XContainer)).ToArray)
        End If
    End Function
    Public Function GetAttachDocNodeValue(p_objAttachDocNode As Object, p_sElementName As String) As String
        Dim aContainer As XContainer
        aContainer = If (TypeOf p_objAttachDocNode Is COMElement, p_objAttachDocNode.Element, CType (p_objAttachDocNode, XContainer))
        ' The string is converted to an XName with no namespace, so namespaced elements do not
        ' match a plain name. Only the first direct child is read, and its Value joins the text of
        ' all its descendants.
        Dim fElement = aContainer.Elements().FirstOrDefault(Function(e) e.Name = p_sElementName)
        If fElement Is Nothing
            Return ""
        Else
            Dim sValue = fElement.Value
            If sValue is nothing
                Return ""
            Else
                Return sValue
            End If
        End If
    End Function
    ''' <summary>
    ''' A document is replaced by its root element, and the local name is returned without the
    ''' namespace (e.g. "{urn:x}Invoice" gives "Invoice").
    ''' </summary>
    Public Function GetAttachDocNodeName(p_objAttachDocNode as Object) As String
        Dim aContainer As XContainer
        aContainer = If(TypeOf p_objAttachDocNode Is COMElement, p_objAttachDocNode.Element, CType(p_objAttachDocNode, XContainer))
        If TypeOf aContainer Is XDocument Then aContainer = DirectCast(aContainer, XDocument).Root
        Return DirectCast(aContainer, XElement).Name.LocalName
    End Function
End Class
''' <summary>
''' Wraps an XML container so COM callers can hold it and pass it back into the node-lookup methods,
''' which unwrap it through Element.
''' </summary>
Public Class COMElement
    Private m_Element As XContainer
    Sub New (ByVal element As XContainer)
        m_Element = element
    End Sub
    Public ReadOnly Property Element () As XContainer
        Get
            Return m_Element
        End Get
    End Property
End Class
''' <summary>
''' Gives COM callers zero-based indexing, a count and enumeration over the message array. An index
''' out of range throws from the array access.
''' </summary>
Public Class COMMessages
    Implements IEnumerable (Of MimeMessage)
    Private m_Array () As MimeMessage
    Sub New (ByVal p_Array () As MimeMessage)
        m_Array = p_Array
    End Sub
    Default ReadOnly Property Item(ByVal index As Integer) As MimeMessage
        Get
            Return m_Array (index)
        End Get
    End Property
    ReadOnly Property Items() As MimeMessage ()
        Get
            Return m_Array
        End Get
    End Property
    ReadOnly Property Count() as Integer
        Get
            Return m_Array.Count
        End Get
    End Property

    ''' <summary>
    ''' The generic enumerator serves LINQ and typed loops, and the non-generic one serves
    ''' late-bound For Each.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator (Of MimeMessage) Implements IEnumerable (Of MimeMessage).GetEnumerator
        Return DirectCast(m_Array, IEnumerable(Of MimeMessage)).GetEnumerator()
    End Function
    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return m_Array.GetEnumerator()
    End Function
End Class
