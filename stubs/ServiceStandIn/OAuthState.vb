' Part of the web services' stand-in: the sign-in of one service, with the codes, refresh tokens
' and access tokens it has issued.
Imports System.Collections.Specialized
Imports System.Net

Public Class OAuthState

    Private ReadOnly Codes As New Dictionary(Of String, String)
    Private ReadOnly RefreshTokens As New HashSet(Of String)
    Private ReadOnly AccessTokens As New HashSet(Of String)

    ''' <summary>
    ''' The sign-in page. The browser stand-in brings the user's answer in the query field
    ''' "answer": allow (or none), deny, or noupload (allowed without the upload permission).
    ''' Strava's redirect carries state, code and the granted scope; the others' the code alone.
    ''' </summary>
    Public Sub SignIn(ByVal ctx As HttpListenerContext, ByVal withScope As Boolean)
        Dim query As NameValueCollection = ctx.Request.QueryString
        Dim redirectUri As String = query("redirect_uri")
        Dim answer As String = If(query("answer"), "allow")
        Dim prefix As String = If(withScope, "?state=&", "?")
        If answer = "deny" Then
            Redirect(ctx, redirectUri & prefix & "error=access_denied")
            Return
        End If
        Dim code As String = NewToken()
        Codes(code) = redirectUri
        If withScope Then
            Redirect(ctx, redirectUri & prefix & "code=" & code & "&scope=" & If(answer = "noupload", "read", "read," & query("scope")))
        Else
            Redirect(ctx, redirectUri & prefix & "code=" & code)
        End If
    End Sub

    ''' <summary>
    ''' A code (once, with the redirect_uri it was issued for, where one is sent) or a refresh
    ''' token (once) for a new access and refresh token; Nothing for anything else.
    ''' </summary>
    Private Function Exchange(ByVal form As NameValueCollection) As String()
        Select Case form("grant_type")
            Case "authorization_code"
                Dim code As String = If(form("code"), "")
                If Not Codes.ContainsKey(code) Then Return Nothing
                If form("redirect_uri") IsNot Nothing AndAlso form("redirect_uri") <> Codes(code) Then Return Nothing
                Codes.Remove(code)
            Case "refresh_token"
                If Not RefreshTokens.Remove(If(form("refresh_token"), "")) Then Return Nothing
            Case Else
                Return Nothing
        End Select
        Dim tokens As String() = {NewToken(), NewToken()}
        AccessTokens.Add(tokens(0))
        RefreshTokens.Add(tokens(1))
        Return tokens
    End Function

    ''' <summary>
    ''' Answers a token request: 400 where Exchange refuses it, else the service's JSON, json, with
    ''' the access token as {0}, the refresh token as {1} and their expiry in Unix seconds as {2}.
    ''' </summary>
    Public Sub Token(ByVal ctx As HttpListenerContext, ByVal form As NameValueCollection, ByVal json As String)
        Dim tokens As String() = Exchange(form)
        If tokens Is Nothing Then
            Reply(ctx, 400, "{""error"":""invalid_grant""}")
        Else
            Reply(ctx, 200, String.Format(json, tokens(0), tokens(1), UnixSeconds(Date.UtcNow) + 21600))
        End If
    End Sub

    Public Function Authorized(ByVal ctx As HttpListenerContext) As Boolean
        Dim header As String = If(ctx.Request.Headers("Authorization"), "")
        Return header.StartsWith("Bearer ") AndAlso AccessTokens.Contains(header.Substring(7))
    End Function

End Class
