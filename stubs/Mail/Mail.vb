' Stand-in for Limilabs Mail.dll (namespaces Limilabs.Mail and Limilabs.Client), which is not
' served: only the members that the parts call. Messages are MimeKit's; the protocols are MailKit's.
Imports System.Collections.Generic
Imports System.Linq
Imports MimeKit

Namespace Limilabs.Mail.Headers
    Public Class MailBox
        Public ReadOnly Property Address As String
        Public ReadOnly Property Name As String

        Public Sub New(ByVal address As String, ByVal name As String)
            Me.Address = address
            Me.Name = name
        End Sub

        Friend Function ToMimeKit() As MailboxAddress
            Return New MailboxAddress(Name, Address)
        End Function
    End Class

    Public Class ContentType
        Public Shared ReadOnly TextPlain As New ContentType("text", "plain")
        Friend ReadOnly MediaType As String
        Friend ReadOnly MediaSubtype As String

        Private Sub New(ByVal mediaType As String, ByVal mediaSubtype As String)
            Me.MediaType = mediaType
            Me.MediaSubtype = mediaSubtype
        End Sub
    End Class
End Namespace

Namespace Limilabs.Mail.MIME
    ''' <summary>An attachment: one MIME part of a mail.</summary>
    Public Class MimeData
        Friend Part As MimePart

        Friend Sub New(ByVal part As MimePart)
            Me.Part = part
        End Sub

        Public WriteOnly Property ContentType As Headers.ContentType
            Set(ByVal value As Headers.ContentType)
                Part.ContentType.MediaType = value.MediaType
                Part.ContentType.MediaSubtype = value.MediaSubtype
            End Set
        End Property

        Public ReadOnly Property FileName As String
            Get
                Return If(Part.FileName, "")
            End Get
        End Property

        ''' <summary>The file name without folders and without characters a file system refuses.</summary>
        Public ReadOnly Property SafeFileName As String
            Get
                Dim name As String = FileName.Substring(FileName.LastIndexOfAny({"\"c, "/"c}) + 1)
                Return String.Concat(name.Select(Function(c) If(System.IO.Path.GetInvalidFileNameChars().Contains(c) OrElse c = "\"c OrElse c = ":"c, "_"c, c)))
            End Get
        End Property

        Public Sub Save(ByVal path As String)
            Using stream As New System.IO.FileStream(path, System.IO.FileMode.Create)
                Part.Content.DecodeTo(stream)
            End Using
        End Sub
    End Class
End Namespace

Namespace Limilabs.Mail
    Public Interface IMail
        ReadOnly Property From As IList(Of Headers.MailBox)
        ReadOnly Property [To] As IList(Of Headers.MailBox)
        ReadOnly Property Subject As String
        ReadOnly Property [Date] As DateTime?
        ReadOnly Property Attachments As IList(Of MIME.MimeData)
        Function GetBodyAsText() As String
    End Interface

    Friend Class MimeMail
        Implements IMail
        Friend ReadOnly Message As MimeMessage

        Friend Sub New(ByVal message As MimeMessage)
            Me.Message = message
        End Sub

        Private Shared Function Boxes(ByVal list As InternetAddressList) As IList(Of Headers.MailBox)
            Return list.Mailboxes.Select(Function(m) New Headers.MailBox(m.Address, m.Name)).ToList()
        End Function

        Public ReadOnly Property From As IList(Of Headers.MailBox) Implements IMail.From
            Get
                Return Boxes(Message.From)
            End Get
        End Property

        Public ReadOnly Property [To] As IList(Of Headers.MailBox) Implements IMail.To
            Get
                Return Boxes(Message.To)
            End Get
        End Property

        Public ReadOnly Property Subject As String Implements IMail.Subject
            Get
                Return Message.Subject
            End Get
        End Property

        ''' <summary>Nothing when the mail has no Date header.</summary>
        Public ReadOnly Property [Date] As DateTime? Implements IMail.Date
            Get
                If Not Message.Headers.Contains(HeaderId.Date) Then Return Nothing
                Return Message.Date.LocalDateTime
            End Get
        End Property

        Public ReadOnly Property Attachments As IList(Of MIME.MimeData) Implements IMail.Attachments
            Get
                Return Message.Attachments.OfType(Of MimePart)().Select(Function(p) New MIME.MimeData(p)).ToList()
            End Get
        End Property

        ''' <summary>
        ''' When the mail has no text part, this returns the HTML body as raw markup, unlike
        ''' Mail.dll, which converts an HTML-only body to plain text.
        ''' </summary>
        Public Function GetBodyAsText() As String Implements IMail.GetBodyAsText
            Return If(Message.TextBody, If(Message.HtmlBody, ""))
        End Function
    End Class

    Public Class MailBuilder
        Public ReadOnly From As New List(Of Headers.MailBox)
        Public ReadOnly [To] As New List(Of Headers.MailBox)
        Public Subject As String
        Public Text As String
        Public Html As String
        Private ReadOnly attachments As New List(Of MIME.MimeData)

        Public Function AddAttachment(ByVal path As String) As MIME.MimeData
            Dim part As New MimePart(MimeTypes.GetMimeType(path)) With {
                .Content = New MimeContent(New System.IO.MemoryStream(System.IO.File.ReadAllBytes(path))),
                .ContentDisposition = New ContentDisposition(ContentDisposition.Attachment),
                .ContentTransferEncoding = ContentEncoding.Base64,
                .FileName = System.IO.Path.GetFileName(path.Replace("\"c, System.IO.Path.DirectorySeparatorChar))}
            Dim data As New MIME.MimeData(part)
            attachments.Add(data)
            Return data
        End Function

        Public Function Create() As IMail
            Dim message As New MimeMessage()
            message.From.AddRange(From.Select(Function(m) m.ToMimeKit()))
            message.To.AddRange([To].Select(Function(m) m.ToMimeKit()))
            message.Subject = If(Subject, "")
            Dim body As New BodyBuilder With {.TextBody = Text, .HtmlBody = Html}
            For Each data As MIME.MimeData In attachments
                body.Attachments.Add(data.Part)
            Next
            message.Body = body.ToMessageBody()
            Return New MimeMail(message)
        End Function

        Public Function CreateFromEml(ByVal eml As Byte()) As IMail
            Return New MimeMail(MimeMessage.Load(New System.IO.MemoryStream(eml)))
        End Function
    End Class
End Namespace

Namespace Limilabs.Mail.Fluent
    ''' <summary>Builds a mail in one expression: Mail.Html(...).From(...).To(...).Subject(...).Create.</summary>
    Public Class Mail
        Private ReadOnly builder As New MailBuilder()

        Public Shared Function Html(ByVal body As String) As Mail
            Dim mail As New Mail()
            mail.builder.Html = body
            Return mail
        End Function

        Public Function From(ByVal address As Headers.MailBox) As Mail
            builder.From.Add(address)
            Return Me
        End Function

        Public Function [To](ByVal address As Headers.MailBox) As Mail
            builder.To.Add(address)
            Return Me
        End Function

        Public Function Subject(ByVal text As String) As Mail
            builder.Subject = text
            Return Me
        End Function

        Public Function Create() As IMail
            Return builder.Create()
        End Function
    End Class
End Namespace

Namespace Limilabs.Mail.Templates
    ''' <summary>
    ''' A text template. [Name] stands for the field or property Name of the data (else of the
    ''' permanent data); [foreach Items]...[end] repeats its block for each element of the list
    ''' Items, whose own fields the block names.
    ''' </summary>
    Public Class Template
        Private ReadOnly text As String
        Private data As Object
        Private permanentData As Object

        Private Sub New(ByVal text As String)
            Me.text = text
        End Sub

        Public Shared Function FromFile(ByVal path As String) As Template
            Return New Template(System.IO.File.ReadAllText(path))
        End Function

        Public Function DataFrom(ByVal data As Object) As Template
            Me.data = data
            Return Me
        End Function

        Public Function PermanentDataFrom(ByVal data As Object) As Template
            permanentData = data
            Return Me
        End Function

        Public Function Render() As String
            Dim repeated As String = System.Text.RegularExpressions.Regex.Replace(text, "\[foreach (\w+)\]([\s\S]*?)\[end\]",
                Function(m)
                    Dim items As Object = Nothing
                    TryValue(m.Groups(1).Value, data, items)
                    Return String.Concat(DirectCast(items, IEnumerable).Cast(Of Object)().Select(Function(item) Fill(m.Groups(2).Value, item)))
                End Function)
            Return Fill(repeated, data)
        End Function

        ''' <summary>A name the source has gives its value (empty for Nothing); else the permanent data's; else it stays.</summary>
        Private Function Fill(ByVal block As String, ByVal source As Object) As String
            Return System.Text.RegularExpressions.Regex.Replace(block, "\[(\w+)\]",
                Function(m)
                    Dim found As Object = Nothing
                    If TryValue(m.Groups(1).Value, source, found) OrElse TryValue(m.Groups(1).Value, permanentData, found) Then Return Convert.ToString(found)
                    Return m.Value
                End Function)
        End Function

        Private Shared Function TryValue(ByVal name As String, ByVal source As Object, ByRef value As Object) As Boolean
            If source Is Nothing Then Return False
            Dim field As Reflection.FieldInfo = source.GetType().GetField(name)
            Dim prop As Reflection.PropertyInfo = source.GetType().GetProperty(name)
            If field IsNot Nothing Then
                value = field.GetValue(source)
            ElseIf prop IsNot Nothing Then
                value = prop.GetValue(source)
            End If
            Return field IsNot Nothing OrElse prop IsNot Nothing
        End Function
    End Class
End Namespace

Namespace Limilabs.Client
    ''' <summary>With Enabled, the clients write their protocol exchange to Trace under the category "Mail.dll".</summary>
    Public Class Log
        Public Shared Enabled As Boolean

        Friend Shared Function Logger() As MailKit.IProtocolLogger
            Return If(Enabled, New TraceLogger(), CType(New MailKit.NullProtocolLogger(), MailKit.IProtocolLogger))
        End Function

        Private Class TraceLogger
            Implements MailKit.IProtocolLogger
            Public Property AuthenticationSecretDetector As MailKit.IAuthenticationSecretDetector Implements MailKit.IProtocolLogger.AuthenticationSecretDetector

            Public Sub LogConnect(ByVal uri As Uri) Implements MailKit.IProtocolLogger.LogConnect
                Diagnostics.Trace.WriteLine("Connected to " & uri.ToString(), "Mail.dll")
            End Sub

            Public Sub LogClient(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer) Implements MailKit.IProtocolLogger.LogClient
                Diagnostics.Trace.Write("C: " & System.Text.Encoding.UTF8.GetString(buffer, offset, count), "Mail.dll")
            End Sub

            Public Sub LogServer(ByVal buffer As Byte(), ByVal offset As Integer, ByVal count As Integer) Implements MailKit.IProtocolLogger.LogServer
                Diagnostics.Trace.Write("S: " & System.Text.Encoding.UTF8.GetString(buffer, offset, count), "Mail.dll")
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
            End Sub
        End Class
    End Class

    Public Class ServerCertificateValidateEventArgs
        Inherits EventArgs
        Public ReadOnly Property Certificate As Security.Cryptography.X509Certificates.X509Certificate
        Public ReadOnly Property SslPolicyErrors As Net.Security.SslPolicyErrors
        Public Property IsValid As Boolean

        Friend Sub New(ByVal certificate As Security.Cryptography.X509Certificates.X509Certificate, ByVal errors As Net.Security.SslPolicyErrors)
            Me.Certificate = certificate
            SslPolicyErrors = errors
            IsValid = errors = Net.Security.SslPolicyErrors.None
        End Sub
    End Class

    ''' <summary>What POP3 and IMAP share: the connection, the certificate check and the login.</summary>
    Public MustInherit Class ClientBase
        Implements IDisposable
        Protected MustOverride ReadOnly Property Client As MailKit.MailService
        Public Event ServerCertificateValidate As EventHandler(Of ServerCertificateValidateEventArgs)

        Private Sub Open(ByVal host As String, ByVal port As Integer, ByVal security As MailKit.Security.SecureSocketOptions)
            Client.ServerCertificateValidationCallback =
                Function(sender, certificate, chain, errors)
                    Dim args As New ServerCertificateValidateEventArgs(certificate, errors)
                    RaiseEvent ServerCertificateValidate(Me, args)
                    Return args.IsValid
                End Function
            Client.Connect(host, port, security)
        End Sub

        Public Sub Connect(ByVal host As String, ByVal port As Integer)
            Open(host, port, MailKit.Security.SecureSocketOptions.None)
        End Sub

        Public Sub ConnectSSL(ByVal host As String, ByVal port As Integer)
            Open(host, port, MailKit.Security.SecureSocketOptions.SslOnConnect)
        End Sub

        Public Sub UseBestLogin(ByVal user As String, ByVal password As String)
            Client.Authenticate(user, password)
        End Sub

        Public Sub Close()
            Client.Disconnect(True)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Client.Dispose()
        End Sub
    End Class
End Namespace

Namespace Limilabs.Client.POP3
    Public Class Pop3
        Inherits ClientBase
        Private ReadOnly pop As New MailKit.Net.Pop3.Pop3Client(Log.Logger())

        Protected Overrides ReadOnly Property Client As MailKit.MailService
            Get
                Return pop
            End Get
        End Property

        Private uids As IList(Of String)

        ''' <summary>The unique ids of all mails in the mailbox; a mail's index in the session is its place here.</summary>
        Public Function GetAll() As List(Of String)
            ' The uid list is kept only for this session, and GetMessageByUID and
            ' DeleteMessageByUID look their uid up in it, so GetAll must run before them; Mail.dll
            ' needs no such call. A uid not in the list gives index -1, which MailKit refuses with
            ' an ArgumentOutOfRangeException.
            uids = pop.GetMessageUids()
            Return uids.ToList()
        End Function

        Public Function GetMessageByUID(ByVal uid As String) As Byte()
            Using stream As New System.IO.MemoryStream()
                pop.GetStream(uids.IndexOf(uid)).CopyTo(stream)
                Return stream.ToArray()
            End Using
        End Function

        ''' <summary>Marks the mail for deletion; the server deletes it at Close.</summary>
        Public Sub DeleteMessageByUID(ByVal uid As String)
            pop.DeleteMessage(uids.IndexOf(uid))
        End Sub
    End Class
End Namespace

Namespace Limilabs.Client.IMAP
    Public Class Flag
        Public Shared ReadOnly All As New Flag(MailKit.Search.SearchQuery.All)
        Public Shared ReadOnly Unseen As New Flag(MailKit.Search.SearchQuery.NotSeen)
        Public Shared ReadOnly Seen As New Flag(MailKit.Search.SearchQuery.Seen)
        Public Shared ReadOnly Flagged As New Flag(MailKit.Search.SearchQuery.Flagged)
        Friend ReadOnly Query As MailKit.Search.SearchQuery

        Private Sub New(ByVal query As MailKit.Search.SearchQuery)
            Me.Query = query
        End Sub
    End Class

    ''' <summary>Works on the folder that Select or SelectInbox opened.</summary>
    Public Class Imap
        Inherits ClientBase
        Private ReadOnly imap As New MailKit.Net.Imap.ImapClient(Log.Logger())
        Private folder As MailKit.IMailFolder

        Protected Overrides ReadOnly Property Client As MailKit.MailService
            Get
                Return imap
            End Get
        End Property

        Public Sub Login(ByVal user As String, ByVal password As String)
            imap.Authenticate(user, password)
        End Sub

        Public Sub [Select](ByVal folderName As String)
            folder = imap.GetFolder(folderName)
            folder.Open(MailKit.FolderAccess.ReadWrite)
        End Sub

        Public Sub SelectInbox()
            folder = imap.Inbox
            folder.Open(MailKit.FolderAccess.ReadWrite)
        End Sub

        Public Function Search(ByVal flag As Flag) As List(Of Long)
            Return folder.Search(flag.Query).Select(Function(u) CLng(u.Id)).ToList()
        End Function

        Public Function GetMessageByUID(ByVal uid As Long) As Byte()
            Using stream As New System.IO.MemoryStream()
                folder.GetStream(New MailKit.UniqueId(CUInt(uid))).CopyTo(stream)
                Return stream.ToArray()
            End Using
        End Function

        Public Sub MarkMessageSeenByUID(ByVal uid As Long)
            folder.Store(New MailKit.UniqueId(CUInt(uid)), New MailKit.StoreFlagsRequest(MailKit.StoreAction.Add, MailKit.MessageFlags.Seen) With {.Silent = True})
        End Sub

        Public Sub MoveByUID(ByVal uid As Long, ByVal folderName As String)
            folder.MoveTo(New MailKit.UniqueId(CUInt(uid)), imap.GetFolder(folderName))
        End Sub

        Public Sub DeleteMessageByUID(ByVal uid As Long)
            Dim id As New MailKit.UniqueId(CUInt(uid))
            folder.Store(id, New MailKit.StoreFlagsRequest(MailKit.StoreAction.Add, MailKit.MessageFlags.Deleted) With {.Silent = True})
            folder.Expunge({id})
        End Sub
    End Class
End Namespace

Namespace Limilabs.Client.SMTP
    ''' <summary>
    ''' Connect only notes the server: MailKit opens the connection at the first command, with
    ''' STARTTLS when StartTLS was called before it.
    ''' </summary>
    Public Class Smtp
        Implements IDisposable
        ''' <summary>
        ''' This SMTP client is built without Log.Logger(), so Log.Enabled traces only POP3 and IMAP
        ''' here, while Mail.dll logs SMTP as well. Smtp also offers no ServerCertificateValidate
        ''' event, so MailKit's own default certificate check decides.
        ''' </summary>
        Private ReadOnly client As New MailKit.Net.Smtp.SmtpClient()
        Private host As String
        Private port As Integer
        Private security As MailKit.Security.SecureSocketOptions

        Public Sub Connect(ByVal host As String, ByVal port As Integer)
            Me.host = host
            Me.port = port
            security = MailKit.Security.SecureSocketOptions.None
        End Sub

        Public Sub ConnectSSL(ByVal host As String, ByVal port As Integer)
            Connect(host, port)
            security = MailKit.Security.SecureSocketOptions.SslOnConnect
        End Sub

        Public Sub StartTLS()
            security = MailKit.Security.SecureSocketOptions.StartTls
        End Sub

        Private Sub Open()
            If Not client.IsConnected Then client.Connect(host, port, security)
        End Sub

        Public Sub UseBestLogin(ByVal user As String, ByVal password As String)
            Open()
            client.Authenticate(user, password)
        End Sub

        Public Sub SendMessage(ByVal mail As Mail.IMail)
            Open()
            client.Send(DirectCast(mail, Mail.MimeMail).Message)
        End Sub

        Public Sub Close()
            If client.IsConnected Then client.Disconnect(True)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            client.Dispose()
        End Sub
    End Class
End Namespace
