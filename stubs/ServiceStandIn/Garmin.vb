' Part of the web services' stand-in: Garmin Connect (sso.garmin.com and connect.garmin.com) on
' port 32240. Sign-in of the one account given on the command line, the redirect after it,
' uploads and sign-out.
Imports System.Net

Module Garmin

    Public Account As String() = {"", ""}
    Private ReadOnly Sessions As New HashSet(Of String)
    Private ReadOnly Uploads As New HashSet(Of String)

    Sub Handle(ByVal ctx As HttpListenerContext)
        Dim path As String = ctx.Request.Url.AbsolutePath
        Dim session As Cookie = ctx.Request.Cookies("SESSIONID")
        Dim signedIn As Boolean = session IsNot Nothing AndAlso Sessions.Contains(session.Value)
        If path = "/sso/login" AndAlso ctx.Request.HttpMethod = "POST" Then
            Dim form = ReadForm(ctx)
            ' Only the one account given on the command line signs in, unlike Garmin Connect,
            ' which accepts any registered account; any other user or password gets the FAIL page.
            If form("username") = Account(0) And form("password") = Account(1) Then
                Dim token As String = NewToken()
                Sessions.Add(token)
                ctx.Response.AppendCookie(New Cookie("SESSIONID", token, "/"))
                Reply(ctx, 200, "<html><body>Signed in</body></html>")
            Else
                Reply(ctx, 200, "<html><script>var status = ""FAIL"";</script><body>Invalid sign in</body></html>")
            End If
        ElseIf path = "/modern" Then
            Redirect(ctx, "/modern/dashboard")
        ElseIf path = "/modern/dashboard" Then
            Reply(ctx, 200, "<html><body>Garmin Connect</body></html>")
        ElseIf path = "/modern/" AndAlso ctx.Request.HttpMethod = "POST" Then
            If Not signedIn Then
                Reply(ctx, 401, "{""message"":""Unauthorized""}")
                Return
            End If
            Dim parts As Dictionary(Of String, Part) = ReadMultipart(ctx)
            If Not parts.ContainsKey("data") Then
                Reply(ctx, 400, "{""message"":""Bad Request""}")
            ElseIf Uploads.Add(Account(0) & " " & Sha256(parts("data").Data)) Then
                Reply(ctx, 200, "{""detailedImportResult"":{""uploadId"":" & Uploads.Count & ",""fileName"":""" & parts("data").FileName & """,""successes"":[{""internalId"":" & Uploads.Count & "}],""failures"":[]}}")
            Else
                Reply(ctx, 200, "{""detailedImportResult"":{""fileName"":""" & parts("data").FileName & """,""successes"":[],""failures"":[{""messages"":[{""code"":202,""content"":""Duplicate Activity.""}]}]}}")
            End If
        ElseIf path = "/modern/profile/profile.faces" AndAlso If(ctx.Request.QueryString("actionMethod"), "").Contains("logout") Then
            If signedIn Then Sessions.Remove(session.Value)
            Reply(ctx, 200, "<html><body>Signed out</body></html>")
        Else
            Reply(ctx, 404, "<html><body>Not found</body></html>")
        End If
    End Sub

End Module
