' Part of the web services' stand-in: Komoot (auth-api.main.komoot.net and external-api.komoot.de)
' on port 32243. Sign-in and tour uploads.
Imports System.Net
Imports System.Text

Module Komoot

    Private ReadOnly SignIn As New OAuthState
    Private ReadOnly Tours As New HashSet(Of String)

    Sub Handle(ByVal ctx As HttpListenerContext)
        Dim path As String = ctx.Request.Url.AbsolutePath
        If path = "/oauth/authorize" Then
            SignIn.SignIn(ctx, False)
        ElseIf path = "/oauth/token" AndAlso ctx.Request.HttpMethod = "POST" Then
            If Not ClientAuthorized(ctx) Then
                Reply(ctx, 401, "{""error"":""unauthorized""}")
                Return
            End If
            SignIn.Token(ctx, ReadForm(ctx), "{{""access_token"":""{0}"",""token_type"":""bearer"",""refresh_token"":""{1}"",""expires_in"":21600,""scope"":""tour-upload""}}")
        ElseIf path = "/v007/tours/" AndAlso ctx.Request.HttpMethod = "POST" Then
            If Not SignIn.Authorized(ctx) Then
                Reply(ctx, 401, "{""error"":""unauthorized""}")
                Return
            End If
            Dim dataType As String = ctx.Request.QueryString("data_type")
            Dim body As Byte() = ReadBody(ctx)
            If dataType <> "fit" And dataType <> "tcx" Then
                Reply(ctx, 400, "{""error"":""bad_request"",""message"":""data_type must be fit, tcx or gpx""}")
            ElseIf Tours.Add(Sha256(body)) Then
                Reply(ctx, 201, "{""id"":" & Tours.Count & ",""status"":""NEW""}")
            Else
                Reply(ctx, 202, "{""status"":""ALREADY_EXISTS""}")
            End If
        Else
            Reply(ctx, 404, "{""error"":""not_found""}")
        End If
    End Sub

    ''' <summary>
    ''' The client's id and secret as Basic authorization.
    ''' </summary>
    Private Function ClientAuthorized(ByVal ctx As HttpListenerContext) As Boolean
        Dim header As String = If(ctx.Request.Headers("Authorization"), "")
        If Not header.StartsWith("Basic ") Then Return False
        Try
            ' Any client id and secret pass as long as the decoded header holds a colon, whereas
            ' Komoot checks them against its registered client.
            Return Encoding.UTF8.GetString(Convert.FromBase64String(header.Substring(6))).Contains(":")
        Catch ex As FormatException
            Return False
        End Try
    End Function

End Module
