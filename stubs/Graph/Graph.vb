' Stand-in for the Microsoft.Graph 4.x client library: Microsoft.Graph 4.x is served, but the
' Microsoft.Graph.Core 2.x that it needs is not. Only the types and members that
' 005_eMailService/Graph.vb calls; each request is a real call to the Graph REST API at the base
' address the client is given, with the bearer token that the authentication provider sets.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Net.Http
Imports System.Threading.Tasks
Imports Newtonsoft.Json.Linq

Namespace Microsoft.Graph
    Public Interface IAuthenticationProvider
        Function AuthenticateRequestAsync(ByVal request As HttpRequestMessage) As Task
    End Interface

    Public Interface IHttpProvider
    End Interface

    Public Delegate Function AuthenticateRequestDelegate(ByVal request As HttpRequestMessage) As Task

    Public Class DelegateAuthenticationProvider
        Implements IAuthenticationProvider
        Private ReadOnly authenticate As AuthenticateRequestDelegate

        Public Sub New(ByVal authenticateRequestAsyncDelegate As AuthenticateRequestDelegate)
            authenticate = authenticateRequestAsyncDelegate
        End Sub

        Public Function AuthenticateRequestAsync(ByVal request As HttpRequestMessage) As Task Implements IAuthenticationProvider.AuthenticateRequestAsync
            Return authenticate(request)
        End Function
    End Class

    Public Class GraphServiceClient
        Private Shared ReadOnly http As New HttpClient()
        Private ReadOnly baseUrl As String
        Private ReadOnly authenticationProvider As IAuthenticationProvider

        ''' <summary>
        ''' The httpProvider argument is ignored, and every client sends through one shared static
        ''' HttpClient, whereas the library sends its requests through the provider it is given.
        ''' </summary>
        Public Sub New(ByVal baseUrl As String, ByVal authenticationProvider As IAuthenticationProvider, ByVal httpProvider As IHttpProvider)
            Me.baseUrl = baseUrl.TrimEnd("/"c)
            Me.authenticationProvider = authenticationProvider
        End Sub

        Public Function Users(ByVal id As String) As UserRequestBuilder
            Return New UserRequestBuilder(Me, "/users/" & Uri.EscapeDataString(id))
        End Function

        Friend Async Function SendAsync(ByVal method As HttpMethod, ByVal path As String, Optional ByVal body As JObject = Nothing) As Task(Of JObject)
            Using request As New HttpRequestMessage(method, baseUrl & path)
                If body IsNot Nothing Then request.Content = New StringContent(body.ToString(), Text.Encoding.UTF8, "application/json")
                Await authenticationProvider.AuthenticateRequestAsync(request)
                Using response As HttpResponseMessage = Await http.SendAsync(request)
                    Dim text As String = Await response.Content.ReadAsStringAsync()
                    If Not response.IsSuccessStatusCode Then Throw New ServiceException(CInt(response.StatusCode) & " " & response.ReasonPhrase & ": " & text)
                    Return If(text = "", New JObject(), JObject.Parse(text))
                End Using
            End Using
        End Function
    End Class

    Public Class ServiceException
        Inherits Exception

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>A request builder: the client and the path of its resource.</summary>
    Public MustInherit Class RequestBuilderBase
        Friend ReadOnly Client As GraphServiceClient
        Friend Path As String

        Friend Sub New(ByVal client As GraphServiceClient, ByVal path As String)
            Me.Client = client
            Me.Path = path
        End Sub
    End Class

    Public Class UserRequestBuilder
        Inherits RequestBuilderBase

        Friend Sub New(ByVal client As GraphServiceClient, ByVal path As String)
            MyBase.New(client, path)
        End Sub

        Public ReadOnly Property MailFolders As CollectionRequest(Of MailFolder)
            Get
                Return New CollectionRequest(Of MailFolder)(Client, Path & "/mailFolders", Function(j) New MailFolder(j))
            End Get
        End Property

        Public ReadOnly Property MailFolders(ByVal id As String) As MailFolderRequestBuilder
            Get
                Return New MailFolderRequestBuilder(Client, Path & "/mailFolders/" & Uri.EscapeDataString(id))
            End Get
        End Property

        Public ReadOnly Property Messages(ByVal id As String) As MessageRequestBuilder
            Get
                Return New MessageRequestBuilder(Client, Path & "/messages/" & Uri.EscapeDataString(id))
            End Get
        End Property
    End Class

    ''' <summary>One mail folder: its messages.</summary>
    Public Class MailFolderRequestBuilder
        Inherits RequestBuilderBase

        Friend Sub New(ByVal client As GraphServiceClient, ByVal path As String)
            MyBase.New(client, path)
        End Sub

        Public ReadOnly Property Messages As CollectionRequest(Of Message)
            Get
                Return New CollectionRequest(Of Message)(Client, Path & "/messages", Function(j) New Message(j))
            End Get
        End Property
    End Class

    ''' <summary>One message: its attachments, and the request that updates it.</summary>
    Public Class MessageRequestBuilder
        Inherits RequestBuilderBase

        Friend Sub New(ByVal client As GraphServiceClient, ByVal path As String)
            MyBase.New(client, path)
        End Sub

        Public ReadOnly Property Attachments As CollectionRequest(Of Attachment)
            Get
                Return New CollectionRequest(Of Attachment)(Client, Path & "/attachments", AddressOf Attachment.FromJson)
            End Get
        End Property

        Public Function Request() As MessageRequestBuilder
            Return Me
        End Function

        ''' <summary>Sends the properties that are set (here: isRead) as a PATCH.</summary>
        Public Async Function UpdateAsync(ByVal message As Message) As Task(Of Message)
            ' Only IsRead reaches the PATCH body, so any other property set on the message is
            ' dropped. The library instead serializes every property of the message that is not
            ' Nothing.
            Dim body As New JObject()
            If message.IsRead.HasValue Then body("isRead") = message.IsRead.Value
            Return New Message(Await Client.SendAsync(New HttpMethod("PATCH"), Path, body))
        End Function
    End Class

    ''' <summary>A collection of a resource; Request() gives the request itself.</summary>
    Public Class CollectionRequest(Of T)
        Inherits RequestBuilderBase
        Private ReadOnly create As Func(Of JObject, T)

        Friend Sub New(ByVal client As GraphServiceClient, ByVal path As String, ByVal create As Func(Of JObject, T))
            MyBase.New(client, path)
            Me.create = create
        End Sub

        Public Function Request() As CollectionRequest(Of T)
            Return Me
        End Function

        Public Function Top(ByVal value As Integer) As CollectionRequest(Of T)
            Path &= "?$top=" & value
            Return Me
        End Function

        Public Async Function GetAsync() As Task(Of CollectionPage(Of T))
            Dim page As New CollectionPage(Of T)()
            page.AddRange((Await Client.SendAsync(HttpMethod.Get, Path))("value").Cast(Of JObject)().Select(create))
            Return page
        End Function
    End Class

    Public Class CollectionPage(Of T)
        Inherits List(Of T)
        Implements IMailFolderMessagesCollectionPage
    End Class

    ''' <summary>The page of a mail folder's messages.</summary>
    Public Interface IMailFolderMessagesCollectionPage
        Inherits IEnumerable
    End Interface

    Public Class MailFolder
        Public Property Id As String
        Public Property DisplayName As String

        Friend Sub New(ByVal json As JObject)
            Id = CStr(json("id"))
            DisplayName = CStr(json("displayName"))
        End Sub
    End Class

    Public Class EmailAddress
        Public Property Address As String
    End Class

    Public Class Recipient
        Public Property EmailAddress As EmailAddress

        Friend Sub New(ByVal json As JToken)
            EmailAddress = New EmailAddress With {.Address = CStr(json("emailAddress")("address"))}
        End Sub
    End Class

    Public Class ItemBody
        Public Property Content As String
    End Class

    Public Class Message
        Public Property Id As String
        Public Property Subject As String
        Public Property From As Recipient
        Public Property SentDateTime As DateTimeOffset?
        Public Property ToRecipients As IEnumerable(Of Recipient)
        Public Property Body As ItemBody
        Public Property IsRead As Boolean?

        Public Sub New()
        End Sub

        Friend Sub New(ByVal json As JObject)
            Id = CStr(json("id"))
            Subject = CStr(json("subject"))
            If json("from") IsNot Nothing Then From = New Recipient(json("from"))
            If json("sentDateTime") IsNot Nothing Then SentDateTime = json("sentDateTime").ToObject(Of DateTimeOffset)()
            ' An absent toRecipients gives an empty list here, where the library's deserializer
            ' leaves ToRecipients as Nothing.
            ToRecipients = If(json("toRecipients"), New JArray()).Select(Function(r) New Recipient(r)).ToList()
            If json("body") IsNot Nothing Then Body = New ItemBody With {.Content = CStr(json("body")("content"))}
            If json("isRead") IsNot Nothing Then IsRead = CBool(json("isRead"))
        End Sub
    End Class

    Public Class Attachment
        Public Property Name As String

        Friend Shared Function FromJson(ByVal json As JObject) As Attachment
            ' Only a file attachment becomes a subtype here, and item and reference attachments
            ' come back as a plain Attachment. The library returns ItemAttachment or
            ' ReferenceAttachment according to @odata.type.
            Dim attachment As Attachment = If(CStr(json("@odata.type")) = "#microsoft.graph.fileAttachment", New FileAttachment With {.ContentBytes = Convert.FromBase64String(CStr(json("contentBytes")))}, New Attachment())
            attachment.Name = CStr(json("name"))
            Return attachment
        End Function
    End Class

    Public Class FileAttachment
        Inherits Attachment
        Public Property ContentBytes As Byte()
    End Class
End Namespace
