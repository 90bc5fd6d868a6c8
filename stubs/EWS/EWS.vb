' Stand-in for Microsoft.Exchange.WebServices (not served) and the Exchange server behind it:
' only the types and members that 005_eMailService/EWS.vb calls. The mailbox is the local folder
' that ExchangeService.Url names: its subfolders are the mail folders (a shared mailbox is the
' subfolder named by its address), each mail an .eml file read with MimeKit; a mail is read while
' a file <mail>.eml.read stands beside it, and flagged while <mail>.eml.flagged does.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq

Namespace Microsoft.Exchange.WebServices.Data
    Public Enum ExchangeVersion
        Exchange2007_SP1
        Exchange2010
        Exchange2010_SP1
        Exchange2010_SP2
        Exchange2013
        Exchange2013_SP1
    End Enum

    Public Enum WellKnownFolderName
        MsgFolderRoot
    End Enum

    Public Enum BasePropertySet
        IdOnly
        FirstClassProperties
    End Enum

    Public Enum BodyType
        HTML
        Text
    End Enum

    Public Enum FolderTraversal
        Shallow
        Deep
    End Enum

    Public Enum DeleteMode
        HardDelete
    End Enum

    Public Enum ConflictResolutionMode
        AlwaysOverwrite
    End Enum

    Public Class WebCredentials
        ''' <summary>
        ''' The user name and password are dropped in this stub, while EWS's WebCredentials keep
        ''' them to authenticate each request.
        ''' </summary>
        Public Sub New(ByVal username As String, ByVal password As String)
        End Sub
    End Class

    Public Class PropertyDefinition
        Friend ReadOnly Name As String

        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class ItemSchema
        Public Shared ReadOnly Flag As New PropertyDefinition("Flag")
        Public Shared ReadOnly MimeContent As New PropertyDefinition("MimeContent")
        Public Shared ReadOnly Attachments As New PropertyDefinition("Attachments")
        Public Shared ReadOnly Subject As New PropertyDefinition("Subject")
        Public Shared ReadOnly ParentFolderId As New PropertyDefinition("ParentFolderId")
    End Class

    Public Class EmailMessageSchema
        Public Shared ReadOnly IsRead As New PropertyDefinition("IsRead")
    End Class

    Public Class FolderSchema
        Public Shared ReadOnly DisplayName As New PropertyDefinition("DisplayName")
    End Class

    Public Class PropertySet
        Inherits List(Of PropertyDefinition)
        Public RequestedBodyType As BodyType = BodyType.HTML

        ''' <summary>
        ''' The base property set is ignored here; in EWS, IdOnly or FirstClassProperties forms part
        ''' of the set.
        ''' </summary>
        Public Sub New(ByVal basePropertySet As BasePropertySet, ParamArray additional() As PropertyDefinition)
            AddRange(additional)
        End Sub

        Public Sub New(ByVal ParamArray properties() As PropertyDefinition)
            AddRange(properties)
        End Sub
    End Class

    Public Class SearchFilter
        ''' <summary>Selects the mails whose IsRead (or Flag) equals the value.</summary>
        Public Class IsEqualTo
            Inherits SearchFilter
            Friend ReadOnly Matches As Func(Of EmailMessage, Boolean)

            Public Sub New(ByVal propertyDefinition As PropertyDefinition, ByVal value As Object)
                ' Any property other than Flag is compared as IsRead in this stub, whereas EWS
                ' compares the property passed.
                Matches = Function(m) CBool(If(propertyDefinition Is ItemSchema.Flag, m.Flagged, m.IsRead)) = CBool(value)
            End Sub
        End Class
    End Class

    Public Class FolderId
        Friend ReadOnly Path As String
        Friend ReadOnly Mailbox As String

        ''' <summary>
        ''' The well-known folder name is ignored: this id resolves to the mailbox root (Url's path,
        ''' or its mailbox subfolder), while in EWS it names that folder.
        ''' </summary>
        Public Sub New(ByVal folderName As WellKnownFolderName, Optional ByVal mailbox As String = Nothing)
            Me.Mailbox = mailbox
        End Sub

        Friend Sub New(ByVal path As String)
            Me.Path = path
        End Sub

        Friend Function Resolve(ByVal service As ExchangeService) As String
            If Path IsNot Nothing Then Return Path
            Return If(Mailbox Is Nothing, service.Url.LocalPath, IO.Path.Combine(service.Url.LocalPath, Mailbox))
        End Function
    End Class

    Public Class ItemId
        Friend ReadOnly File As String

        Friend Sub New(ByVal file As String)
            Me.File = file
        End Sub

        ''' <summary>A hex digest of the mail's file, so that any prefix of it is as unique as can be.</summary>
        Public Overrides Function ToString() As String
            Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
                Return String.Concat(md5.ComputeHash(Text.Encoding.UTF8.GetBytes(File)).Select(Function(b) b.ToString("x2")))
            End Using
        End Function
    End Class

    Public Class FolderView
        Public PropertySet As PropertySet
        Public Traversal As FolderTraversal

        ''' <summary>
        ''' pageSize is ignored, so FindFolders returns every folder; EWS returns at most pageSize
        ''' folders per call.
        ''' </summary>
        Public Sub New(ByVal pageSize As Integer)
        End Sub
    End Class

    Public Class ItemView
        Friend ReadOnly PageSize As Integer

        Public Sub New(ByVal pageSize As Integer)
            Me.PageSize = pageSize
        End Sub
    End Class

    Public Class Folder
        Public ReadOnly Property Id As FolderId
        Public ReadOnly Property DisplayName As String

        Friend Sub New(ByVal path As String)
            Id = New FolderId(path)
            DisplayName = IO.Path.GetFileName(path)
        End Sub
    End Class

    Public Class FindFoldersResults
        Inherits List(Of Folder)
    End Class

    Public Class FindItemsResults(Of T)
        Public ReadOnly Items As New List(Of T)
    End Class

    Public Class MimeContent
        Public ReadOnly Content As Byte()

        Friend Sub New(ByVal content As Byte())
            Me.Content = content
        End Sub
    End Class

    Public Class EmailAddress
        Public ReadOnly Property Address As String

        Friend Sub New(ByVal address As String)
            Me.Address = address
        End Sub
    End Class

    Public Class Attachment
        Public ReadOnly Property Name As String

        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class FileAttachment
        Inherits Attachment
        Private ReadOnly part As MimeKit.MimePart

        Friend Sub New(ByVal part As MimeKit.MimePart)
            MyBase.New(part.FileName)
            Me.part = part
        End Sub

        ''' <summary>Writes the attachment's content to the file.</summary>
        Public Sub Load(ByVal fileName As String)
            Using stream As New FileStream(fileName, FileMode.Create)
                part.Content.DecodeTo(stream)
            End Using
        End Sub
    End Class

    Public Class ExchangeService
        Public Credentials As WebCredentials
        Public Url As Uri

        ''' <summary>
        ''' The requested server version is ignored; EWS uses it for the schema of its requests.
        ''' </summary>
        Public Sub New(ByVal requestedServerVersion As ExchangeVersion)
        End Sub

        Public Function FindFolders(ByVal parentFolderId As FolderId, ByVal view As FolderView) As FindFoldersResults
            Dim results As New FindFoldersResults()
            Dim depth As SearchOption = If(view.Traversal = FolderTraversal.Deep, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly)
            results.AddRange(Directory.GetDirectories(parentFolderId.Resolve(Me), "*", depth).Select(Function(d) New Folder(d)))
            Return results
        End Function

        Public Function FindItems(ByVal parentFolderId As FolderId, ByVal view As ItemView) As FindItemsResults(Of Item)
            Return FindItems(parentFolderId, Function(m) True, view)
        End Function

        Public Function FindItems(ByVal parentFolderId As FolderId, ByVal searchFilter As SearchFilter, ByVal view As ItemView) As FindItemsResults(Of Item)
            Return FindItems(parentFolderId, DirectCast(searchFilter, SearchFilter.IsEqualTo).Matches, view)
        End Function

        ''' <summary>An empty query string selects every mail.</summary>
        Public Function FindItems(ByVal parentFolderId As FolderId, ByVal queryString As String, ByVal view As ItemView) As FindItemsResults(Of Item)
            ' EWS runs a non-empty query string as a search, whereas this stub throws instead.
            If queryString <> "" Then Throw New NotSupportedException("Query strings are not supported by this stand-in")
            Return FindItems(parentFolderId, view)
        End Function

        Private Function FindItems(ByVal parentFolderId As FolderId, ByVal matches As Func(Of EmailMessage, Boolean), ByVal view As ItemView) As FindItemsResults(Of Item)
            Dim results As New FindItemsResults(Of Item)()
            results.Items.AddRange(Directory.GetFiles(parentFolderId.Resolve(Me), "*.eml").OrderBy(Function(f) f).Select(Function(f) New EmailMessage(f)).Where(matches).Take(view.PageSize))
            Return results
        End Function
    End Class

    ''' <summary>A mail: an .eml file of a mail folder.</summary>
    Public Class Item
        Friend File As String
        Protected ReadOnly Message As MimeKit.MimeMessage
        Public Body As String

        Friend Sub New(ByVal file As String)
            Me.File = file
            Message = MimeKit.MimeMessage.Load(file)
        End Sub

        Public ReadOnly Property Id As ItemId
            Get
                Return New ItemId(File)
            End Get
        End Property

        Public ReadOnly Property Subject As String
            Get
                Return Message.Subject
            End Get
        End Property

        ''' <summary>When the mail reached its folder.</summary>
        Public ReadOnly Property DateTimeReceived As DateTime
            Get
                Return IO.File.GetLastWriteTime(File)
            End Get
        End Property

        Public ReadOnly Property MimeContent As MimeContent
            Get
                Return New MimeContent(IO.File.ReadAllBytes(File))
            End Get
        End Property

        Public Sub Load(ByVal propertySet As PropertySet)
            Body = If(propertySet.RequestedBodyType = BodyType.Text, Message.TextBody, If(Message.HtmlBody, Message.TextBody))
        End Sub

        Public Sub Delete(ByVal deleteMode As DeleteMode)
            For Each path As String In {File, File & ".read", File & ".flagged"}
                IO.File.Delete(path)
            Next
        End Sub
    End Class

    Public Class EmailMessage
        Inherits Item
        Public IsRead As Boolean
        Friend ReadOnly Flagged As Boolean

        Friend Sub New(ByVal file As String)
            MyBase.New(file)
            IsRead = IO.File.Exists(file & ".read")
            Flagged = IO.File.Exists(file & ".flagged")
        End Sub

        ''' <summary>
        ''' The property set is ignored and the whole mail is read from its file, while EWS Bind
        ''' loads only the properties asked for.
        ''' </summary>
        Public Shared Function Bind(ByVal service As ExchangeService, ByVal id As ItemId, Optional ByVal propertySet As PropertySet = Nothing) As EmailMessage
            Return New EmailMessage(id.File)
        End Function

        Public ReadOnly Property From As EmailAddress
            Get
                Return New EmailAddress(Message.From.Mailboxes.First().Address)
            End Get
        End Property

        Public ReadOnly Property ToRecipients As List(Of EmailAddress)
            Get
                Return Message.To.Mailboxes.Select(Function(m) New EmailAddress(m.Address)).ToList()
            End Get
        End Property

        Public ReadOnly Property DateTimeSent As DateTime
            Get
                Return Message.Date.LocalDateTime
            End Get
        End Property

        Public ReadOnly Property Attachments As List(Of Attachment)
            Get
                Return Message.Attachments.Select(Function(a) If(TypeOf a Is MimeKit.MimePart, New FileAttachment(DirectCast(a, MimeKit.MimePart)), New Attachment(a.ContentDisposition?.FileName))).ToList()
            End Get
        End Property

        ''' <summary>Stores the read state.</summary>
        Public Sub Update(ByVal conflictResolutionMode As ConflictResolutionMode)
            ' Only IsRead is saved and the conflict mode is ignored, while EWS Update saves every
            ' changed property.
            If IsRead Then
                IO.File.WriteAllText(File & ".read", "")
            Else
                IO.File.Delete(File & ".read")
            End If
        End Sub

        Public Sub Move(ByVal destinationFolderId As FolderId)
            Dim target As String = IO.Path.Combine(destinationFolderId.Path, IO.Path.GetFileName(File))
            For Each suffix As String In {".read", ".flagged"}
                If IO.File.Exists(File & suffix) Then IO.File.Move(File & suffix, target & suffix)
            Next
            IO.File.Move(File, target)
            File = target
        End Sub
    End Class
End Namespace
