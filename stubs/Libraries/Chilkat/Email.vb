' Stand-in replacing the Chilkat library (not served): Global, Email, EmailBundle, StringArray,
' StringBuilder and Mime, with only the members the program calls. The MIME work is handed to MimeKit.
Imports MimeKit
Imports MimeKit.Utils

Namespace Chilkat

    ''' <summary>
    ''' Stands in for Chilkat's own unlock. Nothing here needs unlocking, so it always succeeds.
    ''' </summary>
    Public Class [Global]
        ''' <summary>
        ''' The unlock code is ignored and True always comes back, unlike Chilkat, whose
        ''' UnlockBundle checks the code and can return False.
        ''' </summary>
        Public Function UnlockBundle(ByVal unlockCode As String) As Boolean
            Return True
        End Function
    End Class

    ''' <summary>
    ''' An e-mail held as a MimeKit message. Addresses and subject live in the message; the bodies,
    ''' attachments and related (inline) items are kept apart and the body is rebuilt from them
    ''' once one of them changes. A message read from a server keeps its own body until then.
    ''' An error stays in LastErrorText until the next one.
    ''' </summary>
    Public Class Email
        Inherits LastErrorBase

        Private moMsg As MimeMessage
        Private msText As String
        Private msHtml As String
        Private meEncoding As ContentEncoding = ContentEncoding.Default
        Private moAttachments As New List(Of MimeEntity)
        Private moRelated As New List(Of MimeEntity)
        Private moPatterns As New Dictionary(Of String, String)
        Private mbChanged As Boolean = True
        Friend Uidl As String = ""

        Public Sub New()
            moMsg = New MimeMessage()
        End Sub

        ''' <summary>
        ''' Wraps a message read from a POP3 or IMAP server. sUidl is its POP3 UIDL or IMAP UID.
        ''' </summary>
        Friend Sub New(ByVal oMsg As MimeMessage, ByVal sUidl As String)
            moMsg = oMsg
            Uidl = sUidl
            msText = oMsg.TextBody
            msHtml = oMsg.HtmlBody
            If oMsg.Body IsNot Nothing Then ReadParts(oMsg.Body)
            mbChanged = False
        End Sub

        ' Items inside a multipart/related (other than its root) are related items, whatever their
        ' disposition; other parts that are attachments or carry a file name are attachments.
        Private Sub ReadParts(ByVal oEntity As MimeEntity)
            If TypeOf oEntity Is Multipart Then
                Dim oRoot As MimeEntity = Nothing
                If TypeOf oEntity Is MultipartRelated Then oRoot = DirectCast(oEntity, MultipartRelated).Root
                For Each oChild As MimeEntity In DirectCast(oEntity, Multipart)
                    If oRoot IsNot Nothing AndAlso oChild IsNot oRoot Then
                        moRelated.Add(oChild)
                    Else
                        ReadParts(oChild)
                    End If
                Next
            ElseIf oEntity.IsAttachment OrElse TypeOf oEntity Is MessagePart OrElse Not String.IsNullOrEmpty(PartName(oEntity)) Then
                moAttachments.Add(oEntity)
            End If
        End Sub

#Region "Addresses and subject"
        Public Property Subject As String
            Get
                Return If(moMsg.Subject, "")
            End Get
            Set(ByVal value As String)
                moMsg.Subject = value
            End Set
        End Property

        Public Property From As String
            Get
                Return If(moMsg.From.Count = 0, "", moMsg.From(0).ToString())
            End Get
            Set(ByVal value As String)
                moMsg.From.Clear()
                Dim oAddr As MailboxAddress = Nothing
                If MailboxAddress.TryParse(value, oAddr) Then
                    moMsg.From.Add(oAddr)
                Else
                    LastErrorText = "Not a valid From address: " & value
                End If
            End Set
        End Property

        Public Property FromAddress As String
            Get
                Dim oBox = moMsg.From.Mailboxes.FirstOrDefault()
                Return If(oBox Is Nothing, "", oBox.Address)
            End Get
            Set(ByVal value As String)
                Dim sName As String = FromName
                moMsg.From.Clear()
                moMsg.From.Add(New MailboxAddress(sName, value))
            End Set
        End Property

        Public Property FromName As String
            Get
                Dim oBox = moMsg.From.Mailboxes.FirstOrDefault()
                Return If(oBox Is Nothing OrElse oBox.Name Is Nothing, "", oBox.Name)
            End Get
            Set(ByVal value As String)
                Dim sAddress As String = FromAddress
                moMsg.From.Clear()
                moMsg.From.Add(New MailboxAddress(value, sAddress))
            End Set
        End Property

        Public Property ReplyTo As String
            Get
                Return moMsg.ReplyTo.ToString()
            End Get
            Set(ByVal value As String)
                moMsg.ReplyTo.Clear()
                Dim oList As InternetAddressList = Nothing
                If InternetAddressList.TryParse(value, oList) Then
                    moMsg.ReplyTo.AddRange(oList)
                Else
                    LastErrorText = "Not a valid Reply-To address: " & value
                End If
            End Set
        End Property

        Public Function AddTo(ByVal friendlyName As String, ByVal emailAddress As String) As Boolean
            Return Attempt(Sub() moMsg.To.Add(New MailboxAddress(friendlyName, emailAddress)), bClear:=False)
        End Function

        Public Sub ClearTo()
            moMsg.To.Clear()
        End Sub

        Public Sub ClearCC()
            moMsg.Cc.Clear()
        End Sub

        Public ReadOnly Property NumTo As Integer
            Get
                Return moMsg.To.Mailboxes.Count()
            End Get
        End Property

        Public ReadOnly Property NumCC As Integer
            Get
                Return moMsg.Cc.Mailboxes.Count()
            End Get
        End Property

        Public ReadOnly Property NumBcc As Integer
            Get
                Return moMsg.Bcc.Mailboxes.Count()
            End Get
        End Property

        ''' <summary>Address only, e.g. "bob@example.com". Nothing when index is out of range.</summary>
        Public Function GetToAddr(ByVal index As Integer) As String
            Dim oBox = Mailbox(moMsg.To, index)
            Return If(oBox Is Nothing, Nothing, oBox.Address)
        End Function

        Public Function GetCcAddr(ByVal index As Integer) As String
            Dim oBox = Mailbox(moMsg.Cc, index)
            Return If(oBox Is Nothing, Nothing, oBox.Address)
        End Function

        ''' <summary>Name and address, e.g. "Bob" &lt;bob@example.com&gt;.</summary>
        Public Function GetTo(ByVal index As Integer) As String
            Return Full(Mailbox(moMsg.To, index))
        End Function

        Public Function GetCC(ByVal index As Integer) As String
            Return Full(Mailbox(moMsg.Cc, index))
        End Function

        Public Function GetBcc(ByVal index As Integer) As String
            Return Full(Mailbox(moMsg.Bcc, index))
        End Function

        Private Function Mailbox(ByVal oList As InternetAddressList, ByVal index As Integer) As MailboxAddress
            Dim oBoxes = oList.Mailboxes.ToList()
            If index < 0 OrElse index >= oBoxes.Count Then
                LastErrorText = "Address index " & index & " is out of range (" & oBoxes.Count & " addresses)."
                Return Nothing
            End If
            Return oBoxes(index)
        End Function

        Private Function Full(ByVal oBox As MailboxAddress) As String
            If oBox Is Nothing Then Return Nothing
            Return oBox.ToString()
        End Function

        ''' <summary>
        ''' Content-Transfer-Encoding sets the encoding of the body parts; any other field is set on
        ''' the message header.
        ''' </summary>
        Public Sub AddHeaderField(ByVal fieldName As String, ByVal fieldValue As String)
            If String.Equals(fieldName, "Content-Transfer-Encoding", StringComparison.OrdinalIgnoreCase) Then
                MimeUtils.TryParse(fieldValue, meEncoding)
                mbChanged = True
            Else
                moMsg.Headers(fieldName) = fieldValue
            End If
        End Sub
#End Region

#Region "Bodies"
        ''' <summary>The HTML body when there is one, else the plain-text body.</summary>
        Public Property Body As String
            Get
                Return If(msHtml, If(msText, ""))
            End Get
            Set(ByVal value As String)
                If msHtml IsNot Nothing Then msHtml = value Else msText = value
                mbChanged = True
            End Set
        End Property

        Public Sub SetHtmlBody(ByVal html As String)
            msHtml = html
            mbChanged = True
        End Sub

        ''' <summary>A content type of text/html sets the HTML body, any other the plain-text body.</summary>
        Public Sub SetTextBody(ByVal bodyText As String, ByVal contentType As String)
            If contentType IsNot Nothing AndAlso contentType.Trim().StartsWith("text/html", StringComparison.OrdinalIgnoreCase) Then
                msHtml = bodyText
            Else
                msText = bodyText
            End If
            mbChanged = True
        End Sub

        Public Function AddPlainTextAlternativeBody(ByVal body As String) As Boolean
            msText = body
            mbChanged = True
            Return True
        End Function

        Public Function HasHtmlBody() As Boolean
            Return msHtml IsNot Nothing
        End Function

        ''' <summary>Nothing when the e-mail has no HTML body.</summary>
        Public Function GetHtmlBody() As String
            Return msHtml
        End Function

        ''' <summary>Nothing when the e-mail has no plain-text body.</summary>
        Public Function GetPlainTextBody() As String
            Return msText
        End Function

        ''' <summary>
        ''' Each occurrence of pattern in the subject and bodies is replaced when the e-mail is sent;
        ''' the e-mail itself keeps the pattern.
        ''' </summary>
        Public Function SetReplacePattern(ByVal pattern As String, ByVal replaceString As String) As Boolean
            moPatterns(pattern) = replaceString
            Return True
        End Function

        Private Function ApplyPatterns(ByVal s As String) As String
            For Each oPair In moPatterns
                s = s.Replace(oPair.Key, oPair.Value)
            Next
            Return s
        End Function
#End Region

#Region "Attachments and related items"
        Public Function AddDataAttachment(ByVal fileName As String, ByVal content As Byte()) As Boolean
            Return Attempt(Sub()
                               Dim oPart As New MimePart(MimeTypes.GetMimeType(fileName))
                               oPart.Content = New MimeContent(New MemoryStream(content))
                               oPart.ContentDisposition = New ContentDisposition(ContentDisposition.Attachment)
                               oPart.ContentTransferEncoding = ContentEncoding.Base64
                               oPart.FileName = Path.GetFileName(fileName)
                               moAttachments.Add(oPart)
                               mbChanged = True
                           End Sub, bClear:=False)
        End Function

        Public ReadOnly Property NumAttachments As Integer
            Get
                Return moAttachments.Count
            End Get
        End Property

        Public ReadOnly Property NumRelatedItems As Integer
            Get
                Return moRelated.Count
            End Get
        End Property

        Public Function GetAttachmentFilename(ByVal index As Integer) As String
            Return PartName(Item(moAttachments, index))
        End Function

        Public Function GetRelatedFilename(ByVal index As Integer) As String
            Return PartName(Item(moRelated, index))
        End Function

        Public Function GetAttachmentContentType(ByVal index As Integer) As String
            Return PartType(Item(moAttachments, index))
        End Function

        Public Function GetRelatedContentType(ByVal index As Integer) As String
            Return PartType(Item(moRelated, index))
        End Function

        Public Function GetAttachmentContentID(ByVal index As Integer) As String
            Dim oPart = Item(moAttachments, index)
            Return If(oPart Is Nothing, Nothing, oPart.ContentId)
        End Function

        Public Function GetRelatedContentID(ByVal index As Integer) As String
            Dim oPart = Item(moRelated, index)
            Return If(oPart Is Nothing, Nothing, oPart.ContentId)
        End Function

        Public Function GetAttachmentData(ByVal index As Integer) As Byte()
            Return PartData(Item(moAttachments, index))
        End Function

        Public Function GetRelatedData(ByVal index As Integer) As Byte()
            Return PartData(Item(moRelated, index))
        End Function

        ''' <summary>Size in bytes of the decoded attachment, -1 when index is out of range.</summary>
        Public Function GetAttachmentSize(ByVal index As Integer) As Integer
            Dim bData = GetAttachmentData(index)
            Return If(bData Is Nothing, -1, bData.Length)
        End Function

        Public Function SetAttachmentFilename(ByVal index As Integer, ByVal filename As String) As Boolean
            Return SetPartName(Item(moAttachments, index), filename)
        End Function

        Public Function SetRelatedFilename(ByVal index As Integer, ByVal path As String) As Boolean
            Return SetPartName(Item(moRelated, index), path)
        End Function

        ''' <summary>Writes the attachment under its own file name into dirPath.</summary>
        Public Function SaveAttachedFile(ByVal index As Integer, ByVal dirPath As String) As Boolean
            Return SavePart(Item(moAttachments, index), index, dirPath)
        End Function

        Public Function SaveRelatedItem(ByVal index As Integer, ByVal dirPath As String) As Boolean
            Return SavePart(Item(moRelated, index), index, dirPath)
        End Function

        Private Function Item(ByVal oList As List(Of MimeEntity), ByVal index As Integer) As MimeEntity
            If index < 0 OrElse index >= oList.Count Then
                LastErrorText = "Index " & index & " is out of range (" & oList.Count & " items)."
                Return Nothing
            End If
            Return oList(index)
        End Function

        Private Shared Function PartName(ByVal oPart As MimeEntity) As String
            If oPart Is Nothing Then Return Nothing
            If oPart.ContentDisposition IsNot Nothing AndAlso oPart.ContentDisposition.FileName IsNot Nothing Then Return oPart.ContentDisposition.FileName
            Return oPart.ContentType.Name
        End Function

        Private Shared Function PartType(ByVal oPart As MimeEntity) As String
            If oPart Is Nothing Then Return Nothing
            Return oPart.ContentType.MimeType.ToLowerInvariant()
        End Function

        Private Shared Function PartData(ByVal oPart As MimeEntity) As Byte()
            If oPart Is Nothing Then Return Nothing
            Using oStream As New MemoryStream()
                If TypeOf oPart Is MimePart Then
                    DirectCast(oPart, MimePart).Content.DecodeTo(oStream)
                ElseIf TypeOf oPart Is MessagePart Then
                    DirectCast(oPart, MessagePart).Message.WriteTo(oStream)
                Else
                    oPart.WriteTo(oStream)
                End If
                Return oStream.ToArray()
            End Using
        End Function

        Private Function SetPartName(ByVal oPart As MimeEntity, ByVal sName As String) As Boolean
            If oPart Is Nothing Then Return False
            If oPart.ContentDisposition IsNot Nothing Then oPart.ContentDisposition.FileName = sName
            oPart.ContentType.Name = sName
            Return True
        End Function

        Private Function SavePart(ByVal oPart As MimeEntity, ByVal index As Integer, ByVal sDir As String) As Boolean
            If oPart Is Nothing Then Return False
            Return Attempt(Sub()
                               Dim sName As String = Path.GetFileName(PartName(oPart))
                               If String.IsNullOrEmpty(sName) Then sName = "attachment" & index
                               File.WriteAllBytes(Path.Combine(sDir, sName), PartData(oPart))
                           End Sub, bClear:=False)
        End Function
#End Region

#Region "MIME"
        ''' <summary>
        ''' The message as MimeKit holds it. For sending (bSend) the replace patterns are applied to
        ''' a copy.
        ''' </summary>
        Friend Function ToMime(ByVal bSend As Boolean) As MimeMessage
            If mbChanged OrElse moMsg.Body Is Nothing Then
                moMsg.Body = BuildBody(False)
                mbChanged = False
            End If
            If Not bSend OrElse moPatterns.Count = 0 Then Return moMsg

            Dim oCopy As MimeMessage
            Using oStream As New MemoryStream()
                moMsg.WriteTo(oStream)
                oStream.Position = 0
                oCopy = MimeMessage.Load(oStream)
            End Using
            oCopy.Subject = ApplyPatterns(Subject)
            oCopy.Body = BuildBody(True)
            Return oCopy
        End Function

        ' text and html become multipart/alternative, html with related items multipart/related,
        ' and attachments go with the body into multipart/mixed.
        Private Function BuildBody(ByVal bApply As Boolean) As MimeEntity
            Dim oBody As MimeEntity = Nothing
            If msHtml IsNot Nothing Then
                oBody = NewTextPart("html", msHtml, bApply)
                If moRelated.Count > 0 Then
                    Dim oRelated As New MultipartRelated()
                    oRelated.Add(oBody)
                    For Each oPart In moRelated
                        oRelated.Add(oPart)
                    Next
                    oBody = oRelated
                End If
                If msText IsNot Nothing Then
                    Dim oAlt As New MultipartAlternative()
                    oAlt.Add(NewTextPart("plain", msText, bApply))
                    oAlt.Add(oBody)
                    oBody = oAlt
                End If
            Else
                oBody = NewTextPart("plain", If(msText, ""), bApply)
            End If
            If moAttachments.Count > 0 Then
                Dim oMixed As New Multipart("mixed")
                oMixed.Add(oBody)
                For Each oPart In moAttachments
                    oMixed.Add(oPart)
                Next
                oBody = oMixed
            End If
            Return oBody
        End Function

        Private Function NewTextPart(ByVal sSubtype As String, ByVal sText As String, ByVal bApply As Boolean) As TextPart
            Dim oPart As New TextPart(sSubtype)
            oPart.SetText("utf-8", If(bApply, ApplyPatterns(sText), sText))
            oPart.ContentTransferEncoding = meEncoding
            Return oPart
        End Function

        ''' <summary>Loads the e-mail from an .eml file (as SaveEml or MailMan.SendQ2 write it), replacing what it held.</summary>
        Public Function LoadEml(ByVal emlFilePath As String) As Boolean
            Return Attempt(Sub()
                               Dim oLoaded As New Email(MimeMessage.Load(emlFilePath), "")
                               moMsg = oLoaded.moMsg
                               msText = oLoaded.msText
                               msHtml = oLoaded.msHtml
                               moAttachments = oLoaded.moAttachments
                               moRelated = oLoaded.moRelated
                               moPatterns.Clear()
                               mbChanged = False
                           End Sub, bClear:=False)
        End Function

        Public Function SaveEml(ByVal emlFilePath As String) As Boolean
            Return Attempt(Sub() ToMime(False).WriteTo(emlFilePath), bClear:=False)
        End Function

        ''' <summary>Puts the whole MIME text of the e-mail into sb.</summary>
        Public Function GetMimeSb(ByVal sb As StringBuilder) As Boolean
            Return Attempt(Sub()
                               Using oStream As New MemoryStream()
                                   ToMime(False).WriteTo(oStream)
                                   sb.Value = Encoding.UTF8.GetString(oStream.ToArray())
                               End Using
                           End Sub, bClear:=False)
        End Function
#End Region

        ''' <summary>
        ''' An empty body here, whereas Chilkat's Dispose releases the native resources the e-mail
        ''' holds.
        ''' </summary>
        Public Sub Dispose()
        End Sub
    End Class

    ''' <summary>E-mails read from a mailbox, each with its POP3 UIDL or IMAP UID.</summary>
    Public Class EmailBundle
        Friend ReadOnly Emails As New List(Of Email)

        Public ReadOnly Property MessageCount As Integer
            Get
                Return Emails.Count
            End Get
        End Property

        Public Function GetUidls() As StringArray
            Dim oUidls As New StringArray
            For Each oEmail In Emails
                oUidls.Append(oEmail.Uidl)
            Next
            Return oUidls
        End Function
    End Class

    Public Class StringArray
        Private moItems As New List(Of String)

        Public ReadOnly Property Count As Integer
            Get
                Return moItems.Count
            End Get
        End Property

        ''' <summary>Nothing when index is out of range.</summary>
        Public Function GetString(ByVal index As Integer) As String
            If index < 0 OrElse index >= moItems.Count Then Return Nothing
            Return moItems(index)
        End Function

        Public Function Append(ByVal str As String) As Boolean
            moItems.Add(str)
            Return True
        End Function

        ''' <summary>
        ''' An empty body here, whereas Chilkat's Dispose releases the object's native resources.
        ''' </summary>
        Public Sub Dispose()
        End Sub
    End Class

    ''' <summary>Holds text passed between Email.GetMimeSb and Mime.LoadMimeSb.</summary>
    Public Class StringBuilder
        ''' <summary>
        ''' The text is held only in this Friend field, which the program cannot reach; Chilkat's
        ''' StringBuilder exposes it through public methods such as Append and GetAsString.
        ''' </summary>
        Friend Value As String = ""
    End Class

    Public Class Mime
        Inherits LastErrorBase

        Private moMsg As MimeMessage

        Public Function LoadMimeSb(ByVal sb As StringBuilder) As Boolean
            Return Attempt(Sub()
                               Using oStream As New MemoryStream(Encoding.UTF8.GetBytes(sb.Value))
                                   moMsg = MimeMessage.Load(oStream)
                               End Using
                           End Sub)
        End Function

        ''' <summary>The top-level content type, e.g. "multipart/mixed"; "" before a load.</summary>
        Public ReadOnly Property ContentType As String
            Get
                If moMsg Is Nothing OrElse moMsg.Body Is Nothing Then Return ""
                Return moMsg.Body.ContentType.MimeType.ToLowerInvariant()
            End Get
        End Property
    End Class

End Namespace
