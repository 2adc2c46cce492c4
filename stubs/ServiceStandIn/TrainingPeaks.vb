' Part of the web services' stand-in: TrainingPeaks (oauth.trainingpeaks.com and
' api.trainingpeaks.com) on port 32242. Sign-in and file uploads.
Imports System.Net

Module TrainingPeaks

    Private ReadOnly SignIn As New OAuthState
    Private ReadOnly Files As New Dictionary(Of String, String)

    Sub Handle(ByVal ctx As HttpListenerContext)
        Dim path As String = ctx.Request.Url.AbsolutePath
        If path = "/OAuth/Authorize" Then
            SignIn.SignIn(ctx, False)
        ElseIf path = "/oauth/token" AndAlso ctx.Request.HttpMethod = "POST" Then
            Dim form = ReadForm(ctx)
            Dim tokens As String() = If(form("client_id") Is Nothing Or form("client_secret") Is Nothing, Nothing, SignIn.Exchange(form))
            If tokens Is Nothing Then
                Reply(ctx, 400, "{""error"":""invalid_grant""}")
            Else
                Reply(ctx, 200, String.Format("{{""access_token"":""{0}"",""token_type"":""bearer"",""expires_in"":3600,""refresh_token"":""{1}"",""scope"":""file:write""}}", tokens(0), tokens(1)))
            End If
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
