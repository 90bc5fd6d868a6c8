' Stand-in for Limilabs Mail.dll (namespaces Limilabs.Mail and Limilabs.Client), which is not
' served: only the members that the parts call. Messages are MimeKit's; the protocols are MailKit's.
Imports System.Collections.Generic
Imports MimeKit

Namespace Limilabs.Mail.Headers
    Public Class MailBox
        Friend ReadOnly Address As MailboxAddress

        Public Sub New(ByVal address As String, ByVal name As String)
            Me.Address = New MailboxAddress(name, address)
        End Sub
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
    End Class
End Namespace

Namespace Limilabs.Mail
    Public Interface IMail
    End Interface

    Friend Class MimeMail
        Implements IMail
        Friend ReadOnly Message As MimeMessage

        Friend Sub New(ByVal message As MimeMessage)
            Me.Message = message
        End Sub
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
            message.From.AddRange(From.Select(Function(m) m.Address))
            message.To.AddRange([To].Select(Function(m) m.Address))
            message.Subject = If(Subject, "")
            Dim body As New BodyBuilder With {.TextBody = Text, .HtmlBody = Html}
            For Each data As MIME.MimeData In attachments
                body.Attachments.Add(data.Part)
            Next
            message.Body = body.ToMessageBody()
            Return New MimeMail(message)
        End Function
    End Class
End Namespace

Namespace Limilabs.Client.SMTP
    ''' <summary>
    ''' Connect only notes the server: MailKit opens the connection at the first command, with
    ''' STARTTLS when StartTLS was called before it.
    ''' </summary>
    Public Class Smtp
        Implements IDisposable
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
