' Stand-in for the web services of Garmin Connect, Strava, TrainingPeaks and Komoot, which this
' machine cannot reach: one HttpListener port each on localhost, answering the calls that
' fileupload.exe makes. State lives as long as the process runs.
' Start: ServiceStandIn.exe GARMIN_USER GARMIN_PASSWORD (the Garmin Connect account it accepts).
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web

Module StandIn

    Public ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)

    Sub Main(ByVal args As String())
        If args.Length >= 2 Then Garmin.Account = {args(0), args(1)}
        Dim services As New Dictionary(Of Integer, Action(Of HttpListenerContext)) From {
            {32240, AddressOf Garmin.Handle}, {32241, AddressOf Strava.Handle},
            {32242, AddressOf TrainingPeaks.Handle}, {32243, AddressOf Komoot.Handle}}
        For Each service In services
            Dim listener As New HttpListener()
            listener.Prefixes.Add(String.Format("http://localhost:{0}/", service.Key))
            listener.Start()
            Dim handler As Action(Of HttpListenerContext) = service.Value
            Dim worker As New Thread(Sub() Serve(listener, handler))
            worker.Start()
        Next
        Console.WriteLine("ServiceStandIn listening on " & String.Join(", ", services.Keys))
    End Sub

    ''' <summary>
    ''' One request at a time per service, so a service's state needs no lock.
    ''' </summary>
    Private Sub Serve(ByVal listener As HttpListener, ByVal handler As Action(Of HttpListenerContext))
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Try
                handler(ctx)
            Catch ex As Exception
                Reply(ctx, 500, ex.Message)
            End Try
        Loop
    End Sub

    Public Sub Reply(ByVal ctx As HttpListenerContext, ByVal status As Integer, ByVal body As String)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = If(body.StartsWith("{") Or body.StartsWith("["), "application/json", "text/html")
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub

    Public Sub Redirect(ByVal ctx As HttpListenerContext, ByVal location As String)
        ctx.Response.StatusCode = 302
        ctx.Response.AddHeader("Location", location)
        ctx.Response.Close()
    End Sub

    Public Function ReadBody(ByVal ctx As HttpListenerContext) As Byte()
        Using ms As New MemoryStream
            ctx.Request.InputStream.CopyTo(ms)
            Return ms.ToArray
        End Using
    End Function

    Public Function ReadForm(ByVal ctx As HttpListenerContext) As NameValueCollection
        Return HttpUtility.ParseQueryString(Encoding.UTF8.GetString(ReadBody(ctx)))
    End Function

    ''' <summary>
    ''' The parts of a multipart/form-data body by their names.
    ''' </summary>
    Public Function ReadMultipart(ByVal ctx As HttpListenerContext) As Dictionary(Of String, Part)
        Dim parts As New Dictionary(Of String, Part)
        Dim boundary As String = "--" & Regex.Match(ctx.Request.ContentType, "boundary=(\S+)").Groups(1).Value
        For Each section In Latin1.GetString(ReadBody(ctx)).Split({boundary}, StringSplitOptions.None)
            Dim iContent As Integer = section.IndexOf(vbCrLf & vbCrLf)
            If iContent < 0 Then Continue For
            Dim head As String = section.Substring(0, iContent)
            Dim content As String = section.Substring(iContent + 4)
            If content.EndsWith(vbCrLf) Then content = content.Substring(0, content.Length - 2)
            parts(Regex.Match(head, "name=""([^""]*)""").Groups(1).Value) =
                New Part With {.FileName = Regex.Match(head, "filename=""([^""]*)""").Groups(1).Value, .Data = Latin1.GetBytes(content)}
        Next
        Return parts
    End Function

    Public Function NewToken() As String
        Return Guid.NewGuid.ToString("N")
    End Function

    Public Function Sha256(ByVal data As Byte()) As String
        Using hash = System.Security.Cryptography.SHA256.Create()
            Return Convert.ToBase64String(hash.ComputeHash(data))
        End Using
    End Function

    Public Function UnixSeconds(ByVal d As Date) As Long
        Return CLng((d.ToUniversalTime - New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds)
    End Function

End Module

Public Class Part
    Public Property FileName As String
    Public Property Data As Byte()

    Public ReadOnly Property Text As String
        Get
            Return Encoding.UTF8.GetString(Data)
        End Get
    End Property
End Class
