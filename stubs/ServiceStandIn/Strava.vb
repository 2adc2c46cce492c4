' Part of the web services' stand-in: Strava (www.strava.com) on port 32241. Sign-in, uploads,
' the athlete's activity list, one activity and its streams.
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports Newtonsoft.Json

Module Strava

    Private ReadOnly SignIn As New OAuthState
    Private ReadOnly Activities As New List(Of StravaActivity)

    Sub Handle(ByVal ctx As HttpListenerContext)
        Dim path As String = ctx.Request.Url.AbsolutePath
        If path = "/oauth/authorize" Then
            SignIn.SignIn(ctx, True)
        ElseIf path = "/oauth/token" AndAlso ctx.Request.HttpMethod = "POST" Then
            ' The token exchange runs with no client_id or client_secret checked, whereas Strava
            ' refuses a token request that lacks them.
            SignIn.Token(ctx, ReadForm(ctx), "{{""token_type"":""Bearer"",""access_token"":""{0}"",""refresh_token"":""{1}"",""expires_at"":{2},""expires_in"":21600,""athlete"":{{""id"":1}}}}")
        ElseIf Not SignIn.Authorized(ctx) Then
            Reply(ctx, 401, "{""message"":""Authorization Error""}")
        ElseIf path = "/api/v3/uploads" AndAlso ctx.Request.HttpMethod = "POST" Then
            Upload(ctx)
        ElseIf path = "/api/v3/athlete/activities" Then
            List(ctx)
        Else
            Dim m As Match = Regex.Match(path, "^/api/v3/activities/(\d+)(/streams)?$")
            Dim activity As StravaActivity = If(m.Success, Activities.Find(Function(a) a.Id = CLng(m.Groups(1).Value)), Nothing)
            If activity Is Nothing Then
                Reply(ctx, 404, "{""message"":""Record Not Found""}")
            ElseIf m.Groups(2).Success Then
                ' key_by_type is ignored and the streams always come keyed by type, whereas Strava
                ' sends a list of streams unless key_by_type=true is asked for.
                Reply(ctx, 200, Streams(activity, ctx.Request.QueryString("keys")))
            Else
                Reply(ctx, 200, JsonConvert.SerializeObject(activity.Summary))
            End If
        End If
    End Sub

    Private Sub Upload(ByVal ctx As HttpListenerContext)
        Dim parts As Dictionary(Of String, Part) = ReadMultipart(ctx)
        If Not parts.ContainsKey("file") Then
            Reply(ctx, 400, "{""message"":""Bad Request"",""errors"":[{""field"":""file"",""code"":""empty""}]}")
            Return
        End If
        Dim file As Part = parts("file")
        Dim hash As String = Sha256(file.Data)
        Dim known As StravaActivity = Activities.Find(Function(a) a.Hash = hash)
        If known IsNot Nothing Then
            Reply(ctx, 400, JsonConvert.SerializeObject(New With {.id = NewToken(), .error = file.FileName & " duplicate of activity " & known.Id,
                                                                  .status = "There was an error processing your activity."}))
            Return
        End If
        Dim activity As New StravaActivity With {.Id = 1000 + Activities.Count, .Hash = hash, .Start = Date.UtcNow, .SportType = "Workout",
                                                 .Name = If(parts.ContainsKey("name"), parts("name").Text, IO.Path.GetFileNameWithoutExtension(file.FileName))}
        ' Only a tcx file is read; any other data_type, even one Strava would refuse, is stored as
        ' a Workout with no trackpoints and a distance of 0.
        If parts.ContainsKey("data_type") AndAlso parts("data_type").Text = "tcx" Then
            Try
                activity.ReadTcx(XDocument.Parse(StandIn.Latin1.GetString(file.Data).TrimStart(ChrW(&HEF), ChrW(&HBB), ChrW(&HBF))))
            Catch ex As Exception
                Reply(ctx, 400, JsonConvert.SerializeObject(New With {.id = NewToken(), .error = "Improperly formatted data.", .status = "There was an error processing your activity."}))
                Return
            End Try
        End If
        Activities.Add(activity)
        ' The upload is done at once and carries its activity_id, as the duplicate refusal above
        ' comes at once, whereas Strava first answers that the upload is still being processed and
        ' gives the activity id or the duplicate error only when the upload is polled.
        Reply(ctx, 201, JsonConvert.SerializeObject(New With {.id = NewToken(), .activity_id = activity.Id, .error = CType(Nothing, String), .status = "Your activity is ready."}))
    End Sub

    ''' <summary>
    ''' before and after are Unix seconds; the list is the page asked for, newest first.
    ''' </summary>
    Private Sub List(ByVal ctx As HttpListenerContext)
        Dim query = ctx.Request.QueryString
        Dim before As Long = If(query("before") Is Nothing, Long.MaxValue, CLng(query("before")))
        Dim after As Long = If(query("after") Is Nothing, Long.MinValue, CLng(query("after")))
        Dim page As Integer = If(query("page") Is Nothing, 1, CInt(query("page")))
        Dim perPage As Integer = If(query("per_page") Is Nothing, 30, CInt(query("per_page")))
        Dim found = Activities.Where(Function(a) UnixSeconds(a.Start) < before And UnixSeconds(a.Start) > after).
            OrderByDescending(Function(a) a.Start).Skip((page - 1) * perPage).Take(perPage).Select(Function(a) a.Summary)
        Reply(ctx, 200, JsonConvert.SerializeObject(found))
    End Sub

    ''' <summary>
    ''' One stream for each key asked for that the activity's trackpoints have; a missing sample is null.
    ''' </summary>
    Private Function Streams(ByVal activity As StravaActivity, ByVal keys As String) As String
        Dim samples As New Dictionary(Of String, Func(Of TrackPoint, Object)) From {
            {"time", Function(p) CLng((p.Time - activity.Start).TotalSeconds)},
            {"distance", Function(p) p.Distance},
            {"latlng", Function(p) If(p.Latitude.HasValue, {p.Latitude.Value, p.Longitude.Value}, Nothing)},
            {"altitude", Function(p) p.Altitude},
            {"heartrate", Function(p) p.HeartRate},
            {"cadence", Function(p) p.Cadence},
            {"watts", Function(p) p.Watts}}
        Dim result As New Dictionary(Of String, Object)
        For Each key In If(keys, "").Split(","c)
            If Not samples.ContainsKey(key) Then Continue For
            Dim data As List(Of Object) = activity.Points.Select(samples(key)).ToList
            If data.Any(Function(v) v IsNot Nothing) Then
                result(key) = New With {.data = data, .series_type = "distance", .original_size = data.Count, .resolution = "high"}
            End If
        Next
        Return JsonConvert.SerializeObject(result)
    End Function

End Module

Public Class StravaActivity
    Public Property Id As Long
    Public Property Name As String
    Public Property SportType As String
    Public Property Start As Date
    Public Property Distance As Double
    Public Property Hash As String
    Public Property Points As New List(Of TrackPoint)

    Public Function Summary() As Object
        ' start_date_local repeats the UTC time, where Strava gives the activity's local time.
        Dim sStart As String = Start.ToString("yyyy-MM-ddTHH:mm:ssZ")
        Return New With {.id = Id, .name = Name, .distance = Distance, .sport_type = SportType,
                         .start_date = sStart, .start_date_local = sStart, .manual = False}
    End Function

    ''' <summary>
    ''' Sport, start time, distance and trackpoints of the first activity of a TCX file.
    ''' </summary>
    Public Sub ReadTcx(ByVal doc As XDocument)
        Dim activity As XElement = Named(doc.Root, "Activity").First
        SportType = If(CStr(activity.Attribute("Sport")) = "Biking", "Ride", If(CStr(activity.Attribute("Sport")) = "Running", "Run", "Workout"))
        Start = Date.Parse(Named(activity, "Id").First.Value).ToUniversalTime
        Distance = Named(activity, "Lap").Sum(Function(lap) CDbl(Val(Value(lap, "DistanceMeters"))))
        For Each point In Named(activity, "Trackpoint")
            Points.Add(New TrackPoint With {.Time = Date.Parse(Value(point, "Time")).ToUniversalTime,
                       .Latitude = Number(point, "LatitudeDegrees"), .Longitude = Number(point, "LongitudeDegrees"),
                       .Altitude = Number(point, "AltitudeMeters"), .Distance = Number(point, "DistanceMeters"),
                       .HeartRate = Number(point, "HeartRateBpm"), .Cadence = Number(point, "Cadence"), .Watts = Number(point, "Watts")})
        Next
    End Sub

    Private Shared Function Named(ByVal parent As XElement, ByVal name As String) As IEnumerable(Of XElement)
        Return parent.Descendants.Where(Function(e) e.Name.LocalName = name)
    End Function

    Private Shared Function Value(ByVal parent As XElement, ByVal name As String) As String
        Dim found As XElement = parent.Elements.FirstOrDefault(Function(e) e.Name.LocalName = name)
        Return If(found Is Nothing, Nothing, found.Value)
    End Function

    Private Shared Function Number(ByVal parent As XElement, ByVal name As String) As Double?
        Dim found As XElement = Named(parent, name).FirstOrDefault
        If found Is Nothing Then Return Nothing
        Return Double.Parse(found.Value, Globalization.CultureInfo.InvariantCulture)
    End Function
End Class

Public Class TrackPoint
    Public Property Time As Date
    Public Property Latitude As Double?
    Public Property Longitude As Double?
    Public Property Altitude As Double?
    Public Property Distance As Double?
    Public Property HeartRate As Double?
    Public Property Cadence As Double?
    Public Property Watts As Double?
End Class
