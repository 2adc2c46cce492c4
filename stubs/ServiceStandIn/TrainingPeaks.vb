' Part of the web services' stand-in: TrainingPeaks (oauth.trainingpeaks.com and
' api.trainingpeaks.com) on port 32242. Sign-in and file uploads.
Imports System.Collections.Specialized
Imports System.Net

Module TrainingPeaks

    Private ReadOnly SignIn As New OAuthState
    Private ReadOnly Files As New Dictionary(Of String, String)

    Sub Handle(ByVal ctx As HttpListenerContext)
        Dim path As String = ctx.Request.Url.AbsolutePath
        If path = "/OAuth/Authorize" Then
            SignIn.SignIn(ctx, False)
        ElseIf path = "/oauth/token" AndAlso ctx.Request.HttpMethod = "POST" Then
            ' Without the client's id and secret the form counts as empty, which is refused.
            Dim form = ReadForm(ctx)
            ' Any values of client_id and client_secret pass, whereas TrainingPeaks checks them
            ' against its registered client.
            SignIn.Token(ctx, If(form("client_id") Is Nothing Or form("client_secret") Is Nothing, New NameValueCollection, form),
                         "{{""access_token"":""{0}"",""token_type"":""bearer"",""expires_in"":21600,""refresh_token"":""{1}"",""scope"":""file:write""}}")
        ElseIf path = "/v3/file" AndAlso ctx.Request.HttpMethod = "POST" Then
            If Not SignIn.Authorized(ctx) Then
                Reply(ctx, 401, "{""message"":""Authorization has been denied for this request.""}")
                Return
            End If
            Dim form = ReadForm(ctx)
            Dim data As String = If(form("Data"), "")
            If data = "" Then
                Reply(ctx, 400, "{""message"":""No file data""}")
            ElseIf Files.ContainsKey(data) Then
                Reply(ctx, 422, "{""message"":""Duplicate file""}")
            Else
                Files(data) = form("Title")
                Reply(ctx, 200, "{""Id"":" & Files.Count & ",""FileName"":""" & form("Filename") & """,""Title"":""" & form("Title") & """}")
            End If
        Else
            Reply(ctx, 404, "{""message"":""Not found""}")
        End If
    End Sub

End Module
