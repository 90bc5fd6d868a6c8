' Stand-in for the sign-in library Microsoft.Identity.Client (MSAL). The real one checks the
' authority through Microsoft's instance-discovery host and refuses an http authority, so no token
' can be had on this machine; a sign-in service is not rebuilt here. Only what Graph.AcquireToken
' calls: the client-credentials flow hands out, without any network, a token made from the client
' id and the scopes, which the Graph server stand-in (stubs/Graph) takes as a bearer token.
Imports System.Collections.Generic
Imports System.Threading.Tasks

Namespace Microsoft.Identity.Client

    ''' <summary>The builder is the application it builds.</summary>
    Public Class ConfidentialClientApplicationBuilder
        Implements IConfidentialClientApplication
        Private ReadOnly clientId As String

        Private Sub New(ByVal clientId As String)
            Me.clientId = clientId
        End Sub

        Public Shared Function Create(ByVal clientId As String) As ConfidentialClientApplicationBuilder
            Return New ConfidentialClientApplicationBuilder(clientId)
        End Function

        Public Function WithAuthority(ByVal authorityUri As String, ByVal validateAuthority As Boolean) As ConfidentialClientApplicationBuilder
            Return Me
        End Function

        Public Function WithClientSecret(ByVal clientSecret As String) As ConfidentialClientApplicationBuilder
            Return Me
        End Function

        Public Function Build() As IConfidentialClientApplication
            Return Me
        End Function

        Public Function AcquireTokenForClient(ByVal scopes As IEnumerable(Of String)) As AcquireTokenForClientParameterBuilder Implements IConfidentialClientApplication.AcquireTokenForClient
            Return New AcquireTokenForClientParameterBuilder(clientId & " " & String.Join(" ", scopes))
        End Function
    End Class

    Public Interface IConfidentialClientApplication
        Function AcquireTokenForClient(ByVal scopes As IEnumerable(Of String)) As AcquireTokenForClientParameterBuilder
    End Interface

    Public Class AcquireTokenForClientParameterBuilder
        Private ReadOnly grant As String

        Friend Sub New(ByVal grant As String)
            Me.grant = grant
        End Sub

        Public Function ExecuteAsync() As Task(Of AuthenticationResult)
            Return Task.FromResult(New AuthenticationResult With {.AccessToken = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(grant))})
        End Function
    End Class

    Public Class AuthenticationResult
        Public Property AccessToken As String
    End Class

End Namespace
