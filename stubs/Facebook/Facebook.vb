' Stand-in for the Facebook SDK for .NET (a sign-in service, not served). Only the members that
' Sync.Facebook calls: the login URL is built and the OAuth callback URL is read; the Graph API
' is not reached, so Get, Post and Delete throw FacebookApiException.
Imports System.Web

Namespace Facebook

    Public Class JsonObject
        Inherits Dictionary(Of String, Object)
    End Class

    Public Class JsonArray
        Inherits List(Of Object)
    End Class

    Public Class FacebookApiException
        Inherits Exception
        Public Sub New(Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    Public Class FacebookMediaObject
        Public Property FileName As String
        Public Property ContentType As String
        ' The Graph API is not reached, so the file's bytes are not kept.
        Public Sub SetValue(Value As Byte())
        End Sub
    End Class

    Public Class FacebookOAuthResult
        Public Property IsSuccess As Boolean
        Public Property AccessToken As String = ""
    End Class

    Public Class FacebookClient
        Public Sub New()
        End Sub

        ' The Graph API is not reached, so the token is not kept.
        Public Sub New(AccessToken As String)
        End Sub

        Public Function GetLoginUrl(Parameters As Object) As Uri
            Dim Values = CType(Parameters, IDictionary(Of String, Object))
            Return New Uri("https://www.facebook.com/dialog/oauth?" & String.Join("&", Values.Select(Function(v) v.Key & "=" & Uri.EscapeDataString(CStr(v.Value)))))
        End Function

        ''' <summary>The token comes in the fragment of the redirect address, an error in its query.</summary>
        Public Function ParseOAuthCallbackUrl(Url As Uri) As FacebookOAuthResult
            Dim Values = HttpUtility.ParseQueryString(Url.Fragment.TrimStart("#"c))
            Dim Query = HttpUtility.ParseQueryString(Url.Query)
            If Values("access_token") Is Nothing AndAlso Query("error") Is Nothing Then Throw New ArgumentException("Not an OAuth callback: " & Url.ToString)
            Return New FacebookOAuthResult With {.IsSuccess = Values("access_token") IsNot Nothing, .AccessToken = If(Values("access_token"), "")}
        End Function

        Public Function [Get](Path As String, Optional Parameters As Object = Nothing) As Object
            Throw New FacebookApiException("The Graph API cannot be reached: " & Path)
        End Function

        Public Function Post(Path As String, Parameters As Object) As Object
            Throw New FacebookApiException("The Graph API cannot be reached: " & Path)
        End Function

        Public Function Delete(Path As String) As Object
            Throw New FacebookApiException("The Graph API cannot be reached: " & Path)
        End Function
    End Class

End Namespace
