' Signs in to Strava through its OAuth token endpoint, then calls its v3 REST API to upload an
' activity file, list the athlete's activities, fetch one activity and export its sample streams
' to tab-separated files. The constructor does all the authentication. It reads stored tokens from
' strava.cred in the application folder and renews them with the refresh token. When no token is
' available, it runs a browser sign-in whose redirect is caught by a local HttpListener, then
' stores the new tokens. Results are integer codes, with 0 for success: the constructor uses its
' ByRef pRet and the other methods use their return values. The GET requests and the upload send
' the access token that the constructor fixed, and GetActivityStreams first calls GetActivityById
' for the start time, type and name it writes.
Imports System.IO
Imports System.Net
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography

Imports Newtonsoft.Json
Imports System.Web
Imports System.Collections.Specialized

''' <summary>
''' One instance is bound to one upload file name and one set of tokens, and the token fields are
''' ReadOnly, so only the constructor assigns them.
''' </summary>
Public Class httpStrava
    ''' <summary>
    ''' This is a file name relative to the application folder, except that the constructor treats
    ''' the value "init" as a request to discard the stored credentials.
    ''' </summary>
    Private ReadOnly Uploadfile As String
    ''' <summary>
    ''' Only the upload request is given this container; no other method here uses it.
    ''' </summary>
    Private ReadOnly cookieCon As New CookieContainer
    ''' <summary>
    ''' This stays empty until strava.cred is read or a token response is parsed. An empty access
    ''' token after the refresh step is what starts the interactive sign-in below.
    ''' </summary>
    Private ReadOnly sAccess_token As String = ""
    Private ReadOnly sRefresh_token As String = ""
    ''' <summary>
    ''' This holds the raw text of the expires_at value. It is written back to strava.cred but never
    ''' compared here, because every construction renews the token anyway.
    ''' </summary>
    Private ReadOnly sExpires_at As String = ""

    Public ReadOnly Property AccessToken As String
        Get
            Return sAccess_token
        End Get
    End Property

    ' Const für Strava: Zugangsdaten
    Const sUploadURL As String = "https://www.strava.com/api/v3/uploads"
    Const sAuthorizationUrl As String = "https://www.strava.com/oauth/token"
    Const sActivityListUrl As String = "https://www.strava.com/api/v3/athlete/activities"
    Const sGetActivityByIdUrl As String = "https://www.strava.com/api/v3/activities"
    Const sgetActivityStreamsUrl As String = "https://www.strava.com/api/v3/activities/{0}/streams"

    Const sClientID As String = "YOUR_CLIENT_ID"
    Const sClientSecret As String = "YOUR_CLIENT_SECRET"

    ''' <summary>
    ''' pUploadfile names the file that fileupload sends later, or is "init" to force a fresh
    ''' sign-in. pRet receives 0 or one of the cnStrava codes, and a non-empty AccessToken is what
    ''' makes the instance usable.
    ''' </summary>
    Sub New(ByVal pUploadfile As String, ByRef pRet As Integer)
        Dim iRet As Integer
        Dim sJson As String = ""
        Dim loParams As New System.Collections.Specialized.NameValueCollection
        Dim lasParams() As String
        Dim loFS As FileStream = Nothing
        Dim loCS As CryptoStream = Nothing
        Dim loSR As StreamReader = Nothing
        Dim loDES As New DESCryptoServiceProvider

        ' Resetting pRet first means every early Return below leaves either 0 or the error code
        ' set on that path.
        pRet = 0
        Uploadfile = pUploadfile

        loDES.Key = System.Text.Encoding.ASCII.GetBytes("CHANGEME")
        loDES.IV = System.Text.Encoding.ASCII.GetBytes("12345678")

        'wenn die Datei strava.cred nicht existiert oder kein guter Inhalt vorhanden ist
        'besorgen und neue Datei anlegen
        If pUploadfile = "init" AndAlso IO.File.Exists(My.Application.Info.DirectoryPath & "\strava.cred") Then
            ' A failed delete is ignored; the file then still exists and is read below as usual.
            Try
                IO.File.Delete(My.Application.Info.DirectoryPath & "\strava.cred")
            Catch ex As Exception
            End Try
        End If

        If (IO.File.Exists(My.Application.Info.DirectoryPath & "\strava.cred")) Then
            Try
                'Daten aus strava.cred übernehmen, um später auf Gültigkeit prüfen zu können
                Dim loTR As New StringReader(ReadCredentialText(My.Application.Info.DirectoryPath & "\strava.cred", loDES))
                ' The line order must match WriteCredentials: refresh token, access token, expiry.
                ' Any read or decryption failure is swallowed, which leaves the fields empty.
                ' ReadLine past the end gives Nothing, and in VB Nothing compares equal to "" in
                ' the check below, so an empty or truncated file also ends there.
                sRefresh_token = loTR.ReadLine
                sAccess_token = loTR.ReadLine
                sExpires_at = loTR.ReadLine
            Catch ex As Exception
            Finally
                Try
                    If Not IsNothing(loSR) Then loSR.Close()
                Catch e As Exception
                    loSR = Nothing
                End Try
                Try
                    If Not IsNothing(loCS) Then loCS.Close()
                Catch e As Exception
                    loCS = Nothing
                End Try
                Try
                    If Not IsNothing(loFS) Then loFS.Close()
                Catch e As Exception
                    loFS = Nothing
                End Try
            End Try

            'wenn im strava.cred kein refresh_token vorhanden ist, neue Anmeldung erforderlich
            If sRefresh_token = "" Then
                ' As long as such a file exists, only constructing with "init" deletes it and
                ' reaches the browser sign-in.
                pRet = cnStravaNoRefreshToken
                Return
            End If

            'um die Gültigkeit von strava.cred zu prüfen, wird aus dem refresh_token ein access_token generiert
            'wenn es funktioniert, sind die Daten gültig.
            '--- (muss jedes Mal wiederholt werden, dauerhaft gültige refresh-token scheinen nicht zu funktionieren) ---
            iRet = 0
            sJson = ""

            ' The refresh_token grant returns a new access token and possibly a new refresh token,
            ' and both replace the values read from the file.
            loParams.Clear()
            loParams("client_id") = sClientID
            loParams("client_secret") = sClientSecret
            loParams("refresh_token") = sRefresh_token
            loParams("grant_type") = "refresh_token"
            sJson = GetResponseFromURL_POST(sAuthorizationUrl, loParams, iRet)

            ' iRet is 200 whenever the POST raised no exception, not the status the server sent;
            ' any failure comes back as 0.
            If iRet = 200 Then
                ' The JSON is parsed flat rather than deserialized: quotes and braces are removed,
                ' then the text is split at commas into key:value pairs. Example:
                ' {"access_token":"a1","expires_at":1700000000} becomes
                ' access_token:a1,expires_at:1700000000, which gives sAccess_token = a1 and
                ' sExpires_at = 1700000000. A value containing a colon keeps only the part before
                ' its first colon, and unlisted keys are ignored.
                sJson = sJson.Replace("""", "")
                sJson = sJson.Replace("{", "")
                sJson = sJson.Replace("}", "")

                For Each sJsonDetail In sJson.Split(",")
                    lasParams = sJsonDetail.Split(":")

                    Select Case lasParams(0)
                        Case "refresh_token"
                            sRefresh_token = lasParams(1)
                        Case "access_token"
                            sAccess_token = lasParams(1)
                        Case "expires_at"
                            sExpires_at = lasParams(1)
                    End Select
                Next

                'Daten in strava.cred übernehmen
                Try
                    ' The tokens are already in the fields before the write, so if saving fails
                    ' this instance can still call the API while pRet reports the save error.
                    WriteCredentials(My.Application.Info.DirectoryPath & "\strava.cred", sRefresh_token, sAccess_token, sExpires_at)
                Catch ex As Exception
                    pRet = cnStravaAccessTokenSpeichernFehler
                End Try
            Else
                ' A failed refresh does not fall through to the browser sign-in; the stored file
                ' is kept and the caller gets the refresh error.
                pRet = cnStravaTokenRefreshError
                Return
            End If
        End If

        'wenn keine gültige Datei strava.cred oder sonst was falsch ist, kommt man hier her, 
        'um neu anzumelden und eine neue strava.cred anzulegen
        If sAccess_token = "" Then
            'url acl eingerichtet?
            If Not IsSetURLACL("http://localhost:32222/token_exchange_st/") Then
                ' The reservation lets the listener below bind the prefix for this user. Errors
                ' here are ignored, and listener.Start then decides whether listening works.
                Try
                    'url acl einrichten
                    Add_URLACL("http://localhost:32222/token_exchange_st/", Environment.UserDomainName, Environment.UserName)
                Catch ex As Exception
                End Try
            End If

            Dim listener = New HttpListener()
            ' This prefix must stay identical to the redirect_uri of the sign-in below and the
            ' reserved URL above, including the trailing slash.
            listener.Prefixes.Add("http://localhost:32222/token_exchange_st/")
            Try
                ' Any Start failure is logged to sLogdatei and mapped to
                ' cnStravaAdminRechteNotwendig, and the listener is closed before returning.
                listener.Start()
            Catch e As Exception
                My.Computer.FileSystem.WriteAllText(sLogdatei, Now.ToString & " StravaInit failed " & e.Message & vbNewLine, True)
                pRet = cnStravaAdminRechteNotwendig
                listener.Close()
                Return
            End Try

            Try
                ' This opens the authorization page in the default browser with the listener
                ' prefix as redirect_uri. The browser is sent back to this process with code and
                ' scope in the query, or with error=access_denied.
                System.Diagnostics.Process.Start(ServiceUrl(String.Format("https://www.strava.com/oauth/authorize?client_id={0}&redirect_uri={1}&response_type=code&approval_prompt=force&scope=activity:write,activity:read_all", sClientID, "http://localhost:32222/token_exchange_st/")))
                ' This blocks until the first request arrives on the prefix, and only that one
                ' request is handled.
                Dim ctx = listener.GetContext
                Dim req = ctx.Request
                Dim sAntwort As String
                Dim sCode As String
                Dim iktext As Integer = -1
                Dim istope As Integer = -1

                ' A declined authorization ends here with cnStravaInitAccessDenied, after the
                ' browser has been shown the HTML message.
                If req.Url.Query.ToLower.Contains("error=access_denied") Then
                    sAntwort = "<HTML><HEAD><TITLE>Fit File Repair Tool / File Uploader</TITLE></HEAD><BODY style='font-family: Tahoma,Arial,sans-serif; font-size: 13px;'><br />&nbsp;&nbsp;Sorry, the application 'Fit File Repair Tool / File Uploader' could <strong>not registered</strong> in your Strava profile.</BODY></HTML>"
                    ShowUserMessage(sAntwort, ctx)
                    pRet = cnStravaInitAccessDenied
                    Return
                Else
                    ' If the query has neither code= nor the error, nothing more happens: pRet
                    ' stays 0 and AccessToken stays empty, so the empty token is the only sign of
                    ' this case.
                    iktext = req.Url.Query.ToLower.IndexOf("code=")
                    If iktext > -1 Then

                        istope = req.Url.Query.ToLower.IndexOf("scope=")
                        ' The code is cut out by position, from just after "code=" up to the
                        ' character before "scope=". Example:
                        ' ?state=&code=abc123&scope=read,activity:write gives iktext = 8 and
                        ' istope = 20, so the start is 13 and the length is 19 - 13 = 6, and sCode
                        ' = abc123. This needs scope to follow code with exactly one separator
                        ' between them.
                        sCode = req.Url.Query.Substring(iktext + 5, (istope - 1) - (iktext + 5))

                        ' Only the scopes granted after scope= are checked. Without activity:write
                        ' the registration counts as failed even though a code was issued, and
                        ' that code is never exchanged.
                        If req.Url.Query.Substring(istope + 6).ToLower.Contains("activity:write") Then
                            sAntwort = "<HTML><HEAD><TITLE>Fit File Repair Tool / File Uploader</TITLE></HEAD><BODY style='font-family: Tahoma,Arial,sans-serif; font-size: 13px;'><br />&nbsp;&nbsp;Thank you. The application 'Fit File Repair Tool / File Uploader' is now <strong>registered</strong> in your Strava profile.</BODY></HTML>"
                        Else
                            sAntwort = "<HTML><HEAD><TITLE>Fit File Repair Tool / File Uploader</TITLE></HEAD><BODY style='font-family: Tahoma,Arial,sans-serif; font-size: 13px;'><br />&nbsp;&nbsp;The application 'Fit File Repair Tool / File Uploader' could <strong>not registered</strong> in your Strava profile.<br>&nbsp;&nbsp;Please leave the option <strong>'Upload your activities from Fit File Repair Tool / File Uploader To Strava'</strong> checked.</BODY></HTML>"
                            pRet = cnStravaInitKeinActivityWriteVergeben
                        End If

                        ShowUserMessage(sAntwort, ctx)
                        ' ShowUserMessage has already closed the browser's response, so the
                        ' listener is stopped and closed only after the reply is complete and
                        ' before the token exchange.
                        listener.Stop()
                        req = Nothing
                        ctx = Nothing
                        listener.Close()

                        If pRet = cnStravaInitKeinActivityWriteVergeben Then
                            Return
                        End If

                        iRet = 0
                        sJson = ""

                        'Kontaktaufnahme zur Kopplung 
                        loParams.Clear()
                        loParams("client_id") = sClientID
                        loParams("client_secret") = sClientSecret
                        ' The authorization_code grant exchanges the one-time code from the
                        ' redirect for the first refresh and access tokens, which are parsed the
                        ' same flat way as in the refresh branch.
                        loParams("code") = sCode
                        loParams("grant_type") = "authorization_code"
                        sJson = GetResponseFromURL_POST(sAuthorizationUrl, loParams, iRet)

                        If iRet = 200 Then
                            sJson = sJson.Replace("""", "")
                            sJson = sJson.Replace("{", "")
                            sJson = sJson.Replace("}", "")

                            For Each sJsonDetail In sJson.Split(",")
                                lasParams = sJsonDetail.Split(":")

                                Select Case lasParams(0)
                                    Case "refresh_token"
                                        sRefresh_token = lasParams(1)
                                    Case "access_token"
                                        sAccess_token = lasParams(1)
                                    Case "expires_at"
                                        sExpires_at = lasParams(1)
                                End Select
                            Next

                            'Daten in strava.cred übernehmen
                            Try
                                ' Creating strava.cred here means the next construction takes the
                                ' refresh-token branch instead of the browser sign-in.
                                WriteCredentials(My.Application.Info.DirectoryPath & "\strava.cred", sRefresh_token, sAccess_token, sExpires_at)
                            Catch ex As Exception
                                pRet = cnStravaAccessTokenSpeichernFehler
                            End Try
                        Else
                            ' Status 0 here means the POST threw, so the tokens stay empty.
                            pRet = cnStravaAnforderungAccessTokenFehler
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any failure in the browser flow, including a failing Process.Start, is logged
                ' and reported as a token request error, and the listener is closed only if it is
                ' still listening.
                My.Computer.FileSystem.WriteAllText(sLogdatei, Now.ToString & " Error in httpStrava.vb:New: " & ex.Message & vbNewLine, True)
                If Not IsNothing(listener) Then
                    If listener.IsListening Then listener.Close()
                End If
                pRet = cnStravaAnforderungAccessTokenFehler
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Tries the current-user Windows data protection format first. A CryptographicException means
    ''' the file is treated as the older DES-encrypted format. If both fail, the exception reaches
    ''' the caller's Catch, the tokens stay empty and the constructor returns 118 (TrainingPeaks 148,
    ''' Komoot 158).
    ''' </summary>
    Friend Shared Function ReadCredentialText(ByVal pFile As String, ByVal pDES As DESCryptoServiceProvider) As String
        ' The whole file is read at once. A missing file throws here, outside the Try, straight to
        ' the caller.
        Dim abData As Byte() = IO.File.ReadAllBytes(pFile)
        Try
            ' No extra entropy is passed, matching WriteCredentials, so Unprotect succeeds only
            ' for data that the same Windows user protected with Nothing as entropy.
            Return System.Text.Encoding.UTF8.GetString(ProtectedData.Unprotect(abData, Nothing, DataProtectionScope.CurrentUser))
        Catch ex As CryptographicException
            'ältere Dateien im bisherigen Format lesen
            Using loCS As New CryptoStream(New MemoryStream(abData), pDES.CreateDecryptor, CryptoStreamMode.Read)
                Using loSR As New StreamReader(loCS)
                    Return loSR.ReadToEnd
                End Using
            End Using
        End Try
    End Function

    ''' <summary>
    ''' Three CRLF-separated lines in the order the constructors read them back: refresh token,
    ''' access token, expiry. The protection scope is the current Windows user, so another
    ''' account cannot read the file.
    ''' </summary>
    Friend Shared Sub WriteCredentials(ByVal pFile As String, ByVal pRefresh_token As String, ByVal pAccess_token As String, ByVal pExpires As String)
        ' Each value is followed by CRLF, which StringReader.ReadLine splits on, so a value
        ' containing a line break would shift the fields after it.
        Dim sText As String = pRefresh_token & vbCrLf & pAccess_token & vbCrLf & pExpires & vbCrLf
        IO.File.WriteAllBytes(pFile, ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(sText), Nothing, DataProtectionScope.CurrentUser))
    End Sub

    ''' <summary>
    ''' The parameters are sent form-urlencoded with WebClient.UploadValues. pStatus is 200 when the
    ''' call completes and 0 on any exception, including HTTP error statuses, which WebClient raises
    ''' as WebException. In that case "" is returned and only the exception message is logged. The
    ''' body is decoded with Encoding.Default.
    ''' </summary>
    Public Function GetResponseFromURL_POST(ByVal pUrl As String, ByVal pParameter As System.Collections.Specialized.NameValueCollection, ByRef pStatus As Integer) As String
        Dim response As Byte()
        Dim sRet As String = ""

        pStatus = 200

        Using client As New WebClient()
            Try
                response = client.UploadValues(ServiceUrl(pUrl), pParameter)
                sRet = System.Text.Encoding.Default.GetString(response)
            Catch ex As Exception
                My.Computer.FileSystem.WriteAllText(sLogdatei, Now.ToString & " Error in httpStrava.vb:GetResponseFromURL_POST: " & ex.Message & vbNewLine, True)
                pStatus = 0
                Exit Try
            End Try
        End Using
        Return sRet
    End Function

    ''' <summary>
    ''' This uses the same status convention as the POST variant, sends the access token as a Bearer
    ''' header, decodes the body as UTF-8 and returns "" on failure.
    ''' </summary>
    Public Function GetResponseFromURL_GET(ByVal pUrl As String, ByRef pStatus As Integer) As String
        Dim sRet As String = ""

        pStatus = 200

        Using client As New WebClient()
            Try
                client.Headers.Add("Authorization", String.Format("Bearer {0}", sAccess_token))
                client.Encoding = System.Text.Encoding.UTF8
                sRet = client.DownloadString(ServiceUrl(pUrl))
            Catch ex As Exception
                My.Computer.FileSystem.WriteAllText(sLogdatei, Now.ToString & " Error in httpStrava.vb:GetResponseFromURL_GET: " & ex.Message & vbNewLine, True)
                pStatus = 0
                Exit Try
            End Try
        End Using
        Return sRet
    End Function

    ''' <summary>
    ''' The method uploads Uploadfile from the application folder as multipart/form-data with the
    ''' fields file, data_type and, optionally, name. It returns 0 when the server accepts the
    ''' request and cnGC_AktivitaetBereitsVorhanden when the error body reports a duplicate. Other
    ''' HTTP or network errors give cnVerbindungsfehler, and a missing or unreadable file gives its
    ''' own code. On success the response body is read and discarded, so no upload id is returned.
    ''' </summary>
    Public Function fileupload(ByVal pAktivitaetsName As String) As Integer
        Dim iRet As Integer = 0
        Dim sBoundary2 As String = ""

        Dim sDatatype As String = ""

        '# Upload-File

        If IO.File.Exists(String.Concat(My.Application.Info.DirectoryPath, "\", Uploadfile)) Then
            ' data_type is chosen from the extension, ignoring case; any other extension sends an
            ' empty data_type value.
            If Uploadfile.ToLower.EndsWith(".fit") Then
                sDatatype = "fit"
            ElseIf Uploadfile.ToLower.EndsWith(".tcx") Then
                sDatatype = "tcx"
            End If

            Dim myUpload As Byte()
            Try
                myUpload = IO.File.ReadAllBytes(String.Concat(My.Application.Info.DirectoryPath, "\", Uploadfile))
            Catch ex As Exception
                Return cnFehlerhafteUploaddatei
            End Try

            Try
                ' Expect100Continue is a process-wide ServicePointManager setting, so it also
                ' applies to every later request in the process.
                ServicePointManager.Expect100Continue = True
                Dim request As HttpWebRequest = CType(WebRequest.Create(ServiceUrl(sUploadURL)), HttpWebRequest)
                request.Method = "POST"
                request.CookieContainer = cookieCon
                With request
                    .Headers.Add("Authorization", String.Format("Bearer {0}", sAccess_token))
                    ' A fresh GUID without hyphens, 32 hex characters, is the boundary. Each part
                    ' starts with "--" plus the boundary, and the body ends with "--", the
                    ' boundary and "--".
                    sBoundary2 &= Guid.NewGuid().ToString().Replace("-", "")
                    .ContentType = "multipart/form-data; boundary=" & sBoundary2
                    .KeepAlive = True
                    Dim boundary As String = "--" & sBoundary2

                    ' The body is built in memory first because ContentLength must be set before
                    ' the request stream is opened.
                    Dim ms As New MemoryStream()
                    Dim sw As New StreamWriter(ms)

                    sw.Write(String.Concat(boundary, vbCrLf))
                    sw.Write(String.Format("Content-Disposition: form-data; name=""file""; filename=""{0}""{1}", Uploadfile, vbCrLf))
                    sw.Write("Content-Type: application/octet-stream" & vbCrLf)
                    sw.Write(vbCrLf)
                    ' StreamWriter buffers text, so flushing before and after the raw bytes go
                    ' straight into ms keeps the part headers, the file bytes and the following
                    ' CRLF in order.
                    sw.Flush()
                    'write the file to the stream
                    ms.Write(myUpload, 0, myUpload.Length)
                    sw.Write(vbCrLf)
                    sw.Flush()

                    sw.Write(String.Concat(boundary, vbCrLf))
                    sw.Write("Content-Disposition: form-data; name=""data_type""" & vbCrLf)
                    sw.Write(vbCrLf)
                    ' sDatatype may be empty here, in which case the part carries an empty value.
                    sw.Write(String.Concat(String.Format("{0}", sDatatype), vbCrLf))

                    ' An empty activity name leaves out the name part entirely.
                    If pAktivitaetsName <> "" Then
                        sw.Write(String.Concat(boundary, vbCrLf))
                        sw.Write("Content-Disposition: form-data; name=""name""" & vbCrLf)
                        sw.Write(vbCrLf)
                        sw.Write(String.Concat(String.Format("{0}", pAktivitaetsName), vbCrLf))
                    End If

                    'eigentlich muss das letzte Write nach der termination ein Zeilendings enthalten
                    sw.Write(String.Format("{0}--{1}", boundary, vbCrLf)) 'write the termination line to the stream
                    ' This final flush puts all buffered text into ms before its length is read
                    ' for ContentLength.
                    sw.Flush()

                    sw = Nothing
                    .ContentLength = ms.Length
                    'copy the stream to the request stream
                    Using stream As Stream = .GetRequestStream()
                        ' WriteTo copies the whole MemoryStream regardless of its current
                        ' position.
                        ms.WriteTo(stream)
                    End Using
                    ms.Close()


                    ' GetResponse throws a WebException for error statuses, which is how the
                    ' duplicate and connection cases below are reached.
                    Dim sr As New StreamReader(request.GetResponse().GetResponseStream())
                    sr.ReadToEnd()
                End With
                request = Nothing
            Catch wEx As WebException
                If Not IsNothing(wEx.Response) Then
                    Dim sr As New StreamReader(wEx.Response.GetResponseStream())
                    Dim responseText As String = sr.ReadToEnd()
                    ' The error text is matched against "duplicate of activity" ignoring case; any
                    ' other server error maps to cnVerbindungsfehler.
                    If responseText.ToLower.Contains("duplicate of activity") Then
                        iRet = cnGC_AktivitaetBereitsVorhanden
                    Else
                        iRet = cnVerbindungsfehler
                    End If
                Else
                    iRet = cnVerbindungsfehler
                End If
            Catch ex As Exception
                ' Failures that are not web errors, for example while building the body, return
                ' cnSonstigerFehler.
                iRet = cnSonstigerFehler
            End Try

        Else
            iRet = cnUploaddateiNichtGefunden
        End If

        Return iRet

    End Function

    ''' <summary>
    ''' The HTML is sent as the body of the browser's redirect request. The response is closed only
    ''' after a 3-second pause, which also delays the constructor because it calls this
    ''' synchronously. Errors are logged, not thrown, so the sign-in goes on even if the browser
    ''' could not be answered.
    ''' </summary>
    Sub ShowUserMessage(ByVal pMessageForUser As String, ByVal pContext As HttpListenerContext)
        Try
            Dim res As HttpListenerResponse = pContext.Response
            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(pMessageForUser)
            res.ContentLength64 = bytes.Length
            Dim output As Stream = res.OutputStream
            output.Write(bytes, 0, bytes.Length)
            output.Close()
            System.Threading.Thread.Sleep(3000)
            res.Close()
        Catch ex As Exception
            My.Computer.FileSystem.WriteAllText(sLogdatei, Now.ToString & " Error in httpStrava.vb:ShowUserMessage: " & ex.Message & vbNewLine, True)
        End Try
    End Sub

    ''' <summary>
    ''' The method reads one page of up to 200 activities and writes the non-manual ones, after a
    ''' header line, as tab-separated lines to activities.csv. pDatumVon and pDatumBis are passed
    ''' through as the after and before filters, and "0" means no filter. Later pages are not
    ''' fetched.
    ''' </summary>
    Public Function GetLoggedInAthleteActivities(ByVal pDatumVon As String, ByVal pDatumBis As String) As Integer
        Dim iRet As Integer = 0
        Dim iStatus As Integer
        Dim sURL As String
        Dim res As String = ""

        ' The relative path puts the file in the current working directory, not the application
        ' folder. It is created or overwritten before the request, so it stays empty when the
        ' request fails.
        Dim sw As New StreamWriter("activities.csv")
        Dim anwortdeserialisiert() As Activity
        Dim i As Integer
        Dim sAktivitaet As String
        Dim sTrenner As String = vbTab

        ' Example: pDatumVon = 1600000000 and pDatumBis = "0" give
        ' .../athlete/activities?&after=1600000000&page=1&per_page=200, where the empty before
        ' part leaves a leading &.
        sURL = String.Format("{0}?{1}&{2}&page={3}&per_page={4}",
                             sActivityListUrl,
                             IIf(pDatumBis <> "0", "before=" & pDatumBis, ""),
                             IIf(pDatumVon <> "0", "after=" & pDatumVon, ""),
                             1,
                             200
                             )
        ' Status 0 means the request threw, which includes HTTP errors, and it maps to
        ' cnSonstigerFehler below.
        res = GetResponseFromURL_GET(sURL, iStatus)
        If iStatus = 200 Then
            If res.Trim <> "" Then
                Try
                    ' A deserialization or write error inside the loop yields cnSonstigerFehler,
                    ' and the lines already written stay in the file.
                    anwortdeserialisiert = JsonConvert.DeserializeObject(Of Activity())(res)
                    sw.WriteLine("id" & sTrenner &
                                 "name" & sTrenner &
                                 "start_date" & sTrenner &
                                 "start_date_local" & sTrenner &
                                 "distance" & sTrenner &
                                 "sport_type"
                                 )
                    For i = 0 To anwortdeserialisiert.GetUpperBound(0)
                        With anwortdeserialisiert(i)
                            ' Manual activities are skipped, so the file can have fewer lines than
                            ' the response has entries.
                            If Not .manual Then
                                sAktivitaet = .id & sTrenner &
                                                .name & sTrenner &
                                                .start_date & sTrenner &
                                                .start_date_local & sTrenner &
                                                .distance & sTrenner &
                                                .sport_type
                                sw.WriteLine(sAktivitaet)
                            End If
                        End With
                    Next
                Catch ex As Exception
                    iRet = cnSonstigerFehler
                End Try
            Else
                ' Only a blank 200 body counts as no activities. An empty JSON array []
                ' deserializes to a zero-length array, the loop runs zero times and only the
                ' header is written.
                iRet = cnStravaKeineAktivitaetenGefunden
            End If
        Else
            iRet = cnSonstigerFehler
        End If
        ' No Return comes before this point, so the writer is closed on every path, including
        ' failures.
        sw.Close()
        Return iRet
    End Function

    ''' <summary>
    ''' This only opens the export page in the default browser. No token is sent and nothing is
    ''' saved by this method.
    ''' </summary>
    Public Function GetActivityOriginalUploadfile(ByVal pActivityId As String) As Integer
        Dim iRet As Integer = 0
        Dim sUrl As String

        sUrl = String.Format("https://www.strava.com/activities/{0}/export_original", pActivityId)

        Try
            System.Diagnostics.Process.Start(sUrl)
        Catch ex As Exception
            iRet = cnFehlerBeiBrowserstart
        End Try

        Return iRet
    End Function

    ''' <summary>
    ''' On success the method returns 0 and fills pDetailedActivity. A blank 200 body also returns 0
    ''' but leaves pDetailedActivity as it was passed in.
    ''' </summary>
    Public Function GetActivityById(ByVal pActivityId As String, ByRef pDetailedActivity As DetailedActivity) As Integer
        Dim iRet As Integer = 0
        Dim sURL As String = sGetActivityByIdUrl & "/" & pActivityId & "?include_all_efforts=false"
        Dim iStatus As Integer

        Try
            Dim sAktivitaet As String = GetResponseFromURL_GET(sURL, iStatus)
            If iStatus = 200 Then
                If sAktivitaet.Trim <> "" Then
                    Dim anwortdeserialisiert As DetailedActivity = JsonConvert.DeserializeObject(Of DetailedActivity)(sAktivitaet)
                    pDetailedActivity = anwortdeserialisiert
                End If
            Else
                iRet = cnStravaGetActivityByIdFehler
            End If
        Catch ex As Exception
            iRet = cnStravaGetActivityByIdFehler
        End Try

        Return iRet
    End Function

    ''' <summary>
    ''' Every sample of an activity's streams is written to activity_&lt;id&gt;_streams.csv in the
    ''' current directory. The file holds a header row, then a row with the marker strava-streams,
    ''' the sport type and the name, then one tab-separated row per sample index. Timestamps are the
    ''' activity's start_date plus the time stream's seconds.
    ''' </summary>
    Public Function GetActivityStreams(ByVal pActivityId As String) As Integer
        Dim iRet As Integer = 0
        Dim sStreamURL As String
        Dim iStatus As Integer
        Dim sStreams As String
        Dim sredStreams As StravaActivityStreams
        ' The file is opened before any request is made, so a failure leaves it empty.
        Dim swStravastreams As New StreamWriter("activity_" & pActivityId & "_streams.csv")
        Dim sTrenner As String = vbTab
        Dim iDatenzeilen As Integer
        Dim sLine As String
        Dim i As Integer
        Dim dt_record As DateTime
        Dim sType As String
        Dim sName As String
        Dim deaact = New DetailedActivity

        ' The detail call supplies start_date, sport_type and name. If it fails, its error code is
        ' returned and the streams are never requested.
        iRet = GetActivityById(pActivityId, deaact)
        If iRet = 0 Then
            dt_record = deaact.start_date
            sType = deaact.sport_type
            sName = deaact.name

            sStreamURL = String.Format(sgetActivityStreamsUrl, pActivityId)
            ' key_by_type=true asks for an object keyed by stream type, which matches the named
            ' properties of StravaActivityStreams.
            sStreamURL += "?keys=time,distance,latlng,velocity_smooth,altitude,watts,heartrate,cadence,temp&key_by_type=true"

            Try
                sStreams = GetResponseFromURL_GET(sStreamURL, iStatus)
                ' Every occurrence of null, in any case, becomes -999999 before deserialization,
                ' so missing samples inside numeric arrays appear as -999999 in the file.
                sStreams = Replace(sStreams, "null", "-999999", 1, -1, CompareMethod.Text)
                If iStatus = 200 Then
                    If sStreams.Trim <> "" Then
                        sredStreams = JsonConvert.DeserializeObject(Of StravaActivityStreams)(sStreams)

                        'den Kopf schreiben
                        swStravastreams.WriteLine("sekunden" & sTrenner &
                                                    "zeit" & sTrenner &
                                                    "distanz" & sTrenner &
                                                    "position_laenge" & sTrenner &
                                                    "position_breite" & sTrenner &
                                                    "geschwindigkeit" & sTrenner &
                                                    "hoehe" & sTrenner &
                                                    "herzfrequenz" & sTrenner &
                                                    "leistung" & sTrenner &
                                                    "trittfrequenz" & sTrenner &
                                                    "temperatur"
                                                    )
                        swStravastreams.WriteLine("strava-streams" & sTrenner &
                                                    sType & sTrenner &
                                                    sName
                                                    )
                        'die Daten schreiben
                        iDatenzeilen = 0
                        ' The row count is the length of the longest stream present. Example: time
                        ' 3600, heartrate 3600 and watts 3400 give iDatenzeilen = 3600.
                        If Not sredStreams.time Is Nothing Then iDatenzeilen = sredStreams.time.data.Count
                        If Not sredStreams.distance Is Nothing AndAlso sredStreams.distance.data.Count > iDatenzeilen Then iDatenzeilen = sredStreams.distance.data.Count
                        If Not sredStreams.latlng Is Nothing AndAlso sredStreams.latlng.data.Count > iDatenzeilen Then iDatenzeilen = sredStreams.latlng.data.Count
                        If Not sredStreams.velocity_smooth Is Nothing AndAlso sredStreams.velocity_smooth.data.Count > iDatenzeilen Then iDatenzeilen = sredStreams.velocity_smooth.data.Count
                        If Not sredStreams.altitude Is Nothing AndAlso sredStreams.altitude.data.Count > iDatenzeilen Then iDatenzeilen = sredStreams.altitude.data.Count
                        If Not sredStreams.watts Is Nothing AndAlso sredStreams.watts.data.Count > iDatenzeilen Then iDatenzeilen = sredStreams.watts.data.Count
                        If Not sredStreams.heartrate Is Nothing AndAlso sredStreams.heartrate.data.Count > iDatenzeilen Then iDatenzeilen = sredStreams.heartrate.data.Count
                        If Not sredStreams.cadence Is Nothing AndAlso sredStreams.cadence.data.Count > iDatenzeilen Then iDatenzeilen = sredStreams.cadence.data.Count
                        If Not sredStreams.temp Is Nothing AndAlso sredStreams.temp.data.Count > iDatenzeilen Then iDatenzeilen = sredStreams.temp.data.Count

                        ' Unvollständige Arrays leeren
                        If Not sredStreams.time Is Nothing AndAlso sredStreams.time.data.Count < iDatenzeilen Then sredStreams.time = Nothing
                        If Not sredStreams.distance Is Nothing AndAlso sredStreams.distance.data.Count < iDatenzeilen Then sredStreams.distance = Nothing
                        If Not sredStreams.latlng Is Nothing AndAlso sredStreams.latlng.data.Count < iDatenzeilen Then sredStreams.latlng = Nothing
                        If Not sredStreams.velocity_smooth Is Nothing AndAlso sredStreams.velocity_smooth.data.Count < iDatenzeilen Then sredStreams.velocity_smooth = Nothing
                        If Not sredStreams.altitude Is Nothing AndAlso sredStreams.altitude.data.Count < iDatenzeilen Then sredStreams.altitude = Nothing
                        If Not sredStreams.watts Is Nothing AndAlso sredStreams.watts.data.Count < iDatenzeilen Then sredStreams.watts = Nothing
                        If Not sredStreams.heartrate Is Nothing AndAlso sredStreams.heartrate.data.Count < iDatenzeilen Then sredStreams.heartrate = Nothing
                        If Not sredStreams.cadence Is Nothing AndAlso sredStreams.cadence.data.Count < iDatenzeilen Then sredStreams.cadence = Nothing
                        If Not sredStreams.temp Is Nothing AndAlso sredStreams.temp.data.Count < iDatenzeilen Then sredStreams.temp = Nothing

                        ' Streams shorter than the row count were set to Nothing above, so
                        ' indexing never runs past their end; in the example watts is dropped and
                        ' its column shows "-" in all 3600 rows. The column order here must match
                        ' the header: seconds, clock time, distance, the two latlng values,
                        ' velocity, altitude, heartrate, watts, cadence and temp.
                        For i = 0 To iDatenzeilen - 1
                            sLine = ""
                            If Not sredStreams.time Is Nothing Then
                                sLine = sredStreams.time.data(i).ToString & sTrenner
                                ' The clock time is start_date advanced by the sample's offset and
                                ' formatted with a 24-hour clock; an offset of 90 adds 1 minute 30
                                ' seconds.
                                Dim sz As String = Format(dt_record.AddSeconds(sredStreams.time.data(i)), "yyyy-MM-dd HH:mm:ss")
                                sLine += sz & sTrenner
                            Else
                                sLine = "-" & sTrenner & "-" & sTrenner
                            End If
                            If Not sredStreams.distance Is Nothing Then
                                sLine += sredStreams.distance.data(i).ToString & sTrenner
                            Else
                                sLine += "-" & sTrenner
                            End If
                            If Not sredStreams.latlng Is Nothing Then
                                ' Each latlng sample is a pair and fills two columns, and a
                                ' missing stream fills both with "-".
                                sLine += sredStreams.latlng.data(i)(0).ToString & sTrenner & sredStreams.latlng.data(i)(1).ToString & sTrenner
                            Else
                                sLine += "-" & sTrenner & "-" & sTrenner
                            End If
                            If Not sredStreams.velocity_smooth Is Nothing Then
                                sLine += sredStreams.velocity_smooth.data(i).ToString & sTrenner
                            Else
                                sLine += "-" & sTrenner
                            End If
                            If Not sredStreams.altitude Is Nothing Then
                                sLine += sredStreams.altitude.data(i).ToString & sTrenner
                            Else
                                sLine += "-" & sTrenner
                            End If
                            If Not sredStreams.heartrate Is Nothing Then
                                sLine += sredStreams.heartrate.data(i).ToString & sTrenner
                            Else
                                sLine += "-" & sTrenner
                            End If
                            If Not sredStreams.watts Is Nothing Then
                                sLine += sredStreams.watts.data(i).ToString & sTrenner
                            Else
                                sLine += "-" & sTrenner
                            End If
                            If Not sredStreams.cadence Is Nothing Then
                                sLine += sredStreams.cadence.data(i).ToString & sTrenner
                            Else
                                sLine += "-" & sTrenner
                            End If
                            If Not sredStreams.temp Is Nothing Then
                                sLine += sredStreams.temp.data(i).ToString & sTrenner
                            Else
                                sLine += "-" & sTrenner
                            End If
                            ' Every field appends a trailing tab, so the last one is removed to
                            ' leave 11 fields per row, matching the 11 header names.
                            If Right(sLine, 1) = vbTab Then sLine = Left(sLine, Len(sLine) - 1)
                            swStravastreams.WriteLine(sLine)
                        Next
                    Else
                        iRet = cnStravaGetActivityStreamsFehler
                    End If
                Else
                    iRet = cnStravaGetActivityStreamsFehler
                End If
            Catch ex As Exception
                iRet = cnStravaGetActivityStreamsFehler
            End Try
        End If
        ' The writer is closed on every path, including failures and the case where
        ' GetActivityById failed and the streams were skipped.
        swStravastreams.Close()
        Return iRet
    End Function


End Class
