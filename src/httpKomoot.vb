Imports System
Imports System.Linq
Imports System.Text
Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Security.Cryptography


Public Class HttpKomoot
    ''' <summary>
    ''' Name of the file to upload, resolved against the application directory by fileupload.
    ''' </summary>
    Private Readonly Uploadfile As String
    ''' <summary>
    ''' The token fields are ReadOnly, so only the constructor can set them; AccessToken and
    ''' fileupload read the access token later.
    ''' </summary>
    Private ReadOnly sAccess_token As String = ""
    Private ReadOnly sRefresh_token As String = ""
    Private ReadOnly sExpires_in As String = ""

    Private Const sInitAuthorizationUrl As String = "https://auth-api.main.komoot.net/oauth/authorize"
    Private Const sAuthorizationUrl As String = "https://auth-api.main.komoot.net/oauth/token"
    Private Const sUploadURL As String = "https://external-api.komoot.de/v007/tours/?data_type="
    Private Const sClientID As String = "YOUR_CLIENT_ID"
    Private Const sClientSecret As String = "YOUR_CLIENT_SECRET"
    Public ReadOnly Property AccessToken As String
        Get
            Return sAccess_token
        End Get
    End Property
    ''' <summary>
    ''' Obtains tokens in one of two ways and reports the outcome through pRet, which starts at 0
    ''' and is overwritten with a cn error constant on failure. If komoot.cred exists, its refresh
    ''' token is exchanged for new tokens. Only if no access token results does the interactive
    ''' browser authorization run.
    ''' </summary>
    Public Sub New(pUploadfile As String, ByRef pRet As Integer)
        Dim pStatus As Integer
        Dim sResponse As String = ""

        Dim myHttpListener As HttpListener

        Dim httpParameter As Collections.Specialized.NameValueCollection = New Collections.Specialized.NameValueCollection()
        Dim sToken() As String

        Dim myReader As TextReader = Nothing
        Dim key As New Security.Cryptography.DESCryptoServiceProvider

        pRet = 0
        Uploadfile = pUploadfile
        ' The DES key and IV are used only to read the encrypted credential file.
        key.Key = Text.Encoding.ASCII.GetBytes("CHANGEME")
        key.IV = Text.Encoding.ASCII.GetBytes("12345678")
        If File.Exists(My.Application.Info.DirectoryPath + "\komoot.cred") Then
            Try
                ' The credential text is read line by line in the order refresh token, access
                ' token, expiry. A read failure is swallowed, leaving the fields empty, which the
                ' refresh-token check below then reports.
                myReader = New StringReader(httpStrava.ReadCredentialText(My.Application.Info.DirectoryPath + "\komoot.cred", key))
                sRefresh_token = myReader.ReadLine
                sAccess_token = myReader.ReadLine
                sExpires_in = myReader.ReadLine
            Catch ex As Exception
            Finally
                Try
                    If myReader IsNot Nothing Then
                        myReader.Close()
                    End If
                Catch exe As Exception
                    myReader = Nothing
                End Try
            End Try
            ' Without a refresh token the constructor stops here, so a credential file with an
            ' empty first line never falls through to the browser flow.
            If sRefresh_token = "" Then
                pRet = cnKomootNoRefreshToken
                Return
            End If
            pStatus = 0
            sResponse = ""
            httpParameter.Clear()
            httpParameter("grant_type") = "refresh_token"
            httpParameter("redirect_uri") = "http://localhost:32223/token_exchange_km/"
            httpParameter("refresh_token") = sRefresh_token
            ' The refresh call sends False for pSetAccessToken, so the request carries only the
            ' Basic client authorization set in GetResponseFromURL_POST.
            sResponse = GetResponseFromURL_POST(sAuthorizationUrl, httpParameter, False, pStatus)
            If pStatus = 200 Then
                ' The JSON is parsed by hand: quotes and braces are removed, the text is split on
                ' commas into pairs, and each pair is split on colons. For example
                ' {"access_token":"abc","expires_in":3600} becomes
                ' access_token:abc,expires_in:3600, giving sAccess_token = abc and sExpires_in =
                ' 3600. Keys that are not listed are ignored.
                sResponse = sResponse.Replace("""", "")
                sResponse = sResponse.Replace("{", "")
                sResponse = sResponse.Replace("}", "")
                Dim aToken() As String
                aToken = sResponse.Split(",")
                For Each sPair As String In aToken
                    sToken = sPair.Split(":")
                    Select Case sToken(0)
                        Case "refresh_token"
                            sRefresh_token = sToken(1)
                        Case "access_token"
                            sAccess_token = sToken(1)
                        Case "expires_in"
                            sExpires_in = sToken(1)
                    End Select
                Next
                Try
                    ' A failed save sets an error code but does not return, so the refreshed
                    ' access token is still kept in memory for this instance.
                    httpStrava.WriteCredentials(My.Application.Info.DirectoryPath + "\komoot.cred", sRefresh_token, sAccess_token, sExpires_in)
                Catch ex As Exception
                    pRet = cnKomootAccessTokenSpeichernFehler
                End Try
            Else
                pRet = cnKomootTokenRefreshError
                Return
            End If
        End If

        ' Reached when there was no credential file, or when the refresh returned no access_token
        ' pair.
        If sAccess_token = "" Then

            ' Registers the listener prefix for the current user if it is missing. A registration
            ' failure is ignored here and only surfaces if Start fails below.
            If IsSetURLACL("http://localhost:32223/token_exchange_km/") = False Then
                Try
                    Add_URLACL("http://localhost:32223/token_exchange_km/", Environment.UserDomainName, System.Environment.UserName)
                Catch ex As Exception
                End Try
            End If
            myHttpListener = New HttpListener()
            myHttpListener.Prefixes.Add("http://localhost:32223/token_exchange_km/")

            Try
                ' If Start fails, the failure is logged and pRet is set to
                ' cnKomootAdminRechteNotwendig before returning.
                myHttpListener.Start()
            Catch exe As Exception
                My.Computer.FileSystem.WriteAllText(sLogdatei, Now.ToString & " KomootInit failed " & exe.Message + vbNewLine, True)
                pRet = cnKomootAdminRechteNotwendig
                myHttpListener.Close()
                Return
            End Try

            Try
                ' The authorize URL is passed through ServiceUrl and handed to Process.Start,
                ' which lets the shell open it. The redirect_uri must match the listener prefix
                ' exactly so the browser is sent back to this process.
                Process.Start(ServiceUrl(
                    String.Format("https://auth-api.main.komoot.net/oauth/authorize?client_id={0}&redirect_uri={1}&response_type=code&approval_prompt=force&scope=tour-upload",
                                 sClientID,
                                 "http://localhost:32223/token_exchange_km/")))
                ' GetContext blocks without a timeout until the browser makes its first request to
                ' the redirect URI.
                Dim myHttpListenerContext As HttpListenerContext = myHttpListener.GetContext()
                Dim myHttpListenerRequest As System.Net.HttpListenerRequest = myHttpListenerContext.Request
                If myHttpListenerRequest.Url.Query.ToLower.Contains("error=access_denied") Then
                    sResponse = "<HTML><HEAD><TITLE>Fit File Repair Tool</TITLE></HEAD><BODY style='font-family: Tahoma,Arial,sans-serif; font-size: 13px;'><br />&nbsp;&nbsp;Sorry, the application 'Fit File Repair Tool' could <strong>not registered</strong> in your Komoot profile.</BODY></HTML>"
                    ShowUserMessage(sResponse, myHttpListenerContext)
                    pRet = cnKomootInitAccessDenied
                    Return
                End If
                Dim iIndex As Integer = -1
                ' IndexOf runs on the lower-cased query, but Substring uses the original query so
                ' the code keeps its case. For example, with ?code=AbC&state=x the index is 1, the
                ' substring starts at 6, and splitting on & gives AbC. If code= is absent, nothing
                ' further happens and pRet stays 0 with no access token.
                iIndex = myHttpListenerRequest.Url.Query.ToLower.IndexOf("code=")
                Dim sCode As String
                If iIndex > -1 Then
                    sCode = System.Web.HttpUtility.UrlDecode(myHttpListenerRequest.Url.Query.Substring(iIndex + 5).Split("&"c)(0))

                    sResponse = "<HTML><HEAD><TITLE>Fit File Repair Tool</TITLE></HEAD><BODY style='font-family: Tahoma,Arial,sans-serif; font-size: 13px;'><br />&nbsp;&nbsp;Thank you. The application 'Fit File Repair Tool' is now <strong>registered</strong> in your Komoot profile.</BODY></HTML>"
                    ShowUserMessage(sResponse, myHttpListenerContext)

                    ' The listener is stopped and closed right after the browser page is sent,
                    ' before the token request is made.
                    myHttpListener.Stop()
                    myHttpListenerRequest = Nothing
                    myHttpListenerContext = Nothing
                    myHttpListener.Close()

                    pStatus = 0
                    sResponse = ""
                    httpParameter.Clear()
                    httpParameter("grant_type") = "authorization_code"
                    httpParameter("redirect_uri") = "http://localhost:32223/token_exchange_km/"
                    httpParameter("code") = sCode
                    ' This is the same request shape as the refresh, with grant_type
                    ' authorization_code and the received code.
                    sResponse = GetResponseFromURL_POST(sAuthorizationUrl, httpParameter, False, pStatus)
                    If pStatus = 200 Then
                        sResponse = sResponse.Replace("""", "")
                        sResponse = sResponse.Replace("{", "")
                        sResponse = sResponse.Replace("}", "")
                        Dim aToken() As String
                        aToken = sResponse.Split(",")
                        For Each sPair As String In aToken
                            sToken = sPair.Split(":")
                            Select Case sToken(0)
                                Case "refresh_token"
                                    sRefresh_token = sToken(1)
                                Case "access_token"
                                    sAccess_token = sToken(1)
                                Case "expires_in"
                                    sExpires_in = sToken(1)
                            End Select
                        Next
                        Try
                            httpStrava.WriteCredentials(My.Application.Info.DirectoryPath + "\komoot.cred", sRefresh_token, sAccess_token, sExpires_in)
                        Catch ex As Exception
                            pRet = cnKomootAccessTokenSpeichernFehler
                        End Try

                    Else
                        pRet = cnKomootAnforderungAccessTokenFehler
                    End If
                End If
            Catch exe As Exception
                ' Any exception in the browser flow is logged, the listener is closed if it is
                ' still listening, and the flow is reported as a token request error.
                My.Computer.FileSystem.WriteAllText(sLogdatei, Now.ToString & " Error in httpKomoot.vb:New: " & exe.Message + vbNewLine, True)
                If Not IsNothing(myHttpListener) Then
                    If myHttpListener.IsListening Then
                        myHttpListener.Close()
                    End If
                End If
                pRet = cnKomootAnforderungAccessTokenFehler

            End Try
        End If
    End Sub
    ''' <summary>
    ''' pStatus is 200 whenever UploadValues returns without an exception, and 0 otherwise. It is
    ''' never the real HTTP status code, and on failure the returned string is empty. WebClient
    ''' throws for non-success HTTP responses, so those also produce 0.
    ''' </summary>
    Public Function GetResponseFromURL_POST(pUrl As String, pParameter As Collections.Specialized.NameValueCollection, pSetAccessToken As Boolean, ByRef pStatus As Integer) As String
        Dim wByteArray() As Byte = Nothing
        Dim wResponseString As String = ""
        pStatus = 200
        Using wClient As New WebClient
            If pSetAccessToken Then
                ' This header is used only when pSetAccessToken is True. Both callers in this
                ' class pass False.
                wClient.Headers.Add("Authorization", "Bearer " & AccessToken)
            End If
            wClient.Headers.Add("Accept", "application/json")

            'Basic Authorization with Client-ID and Client-Secret
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes("YOUR_CLIENT_ID:YOUR_CLIENT_SECRET")
            wClient.Headers.Add("Authorization", "Basic " & Convert.ToBase64String(byteArray))

            Try
                wByteArray = wClient.UploadValues(ServiceUrl(pUrl), "POST", pParameter)
                ' The response bytes are decoded with the system default code page, not UTF-8.
                wResponseString = Encoding.Default.GetString(wByteArray)
            Catch ex As Exception
                My.Computer.FileSystem.WriteAllText(sLogdatei, Now.ToString & " Error in httpKomoot.vb:GetResponseFromURL_POST: " & ex.Message + vbNewLine, True)
                pStatus = 0
            End Try
        End Using
        Return wResponseString
    End Function
    ''' <summary>
    ''' Sends an HTML page to the browser that hit the redirect URI. Errors are logged rather than
    ''' raised, so the token flow continues.
    ''' </summary>
    Public Sub ShowUserMessage(pMessageForUser As String, pContext As HttpListenerContext)
        Try
            Dim myHttpListenerResponse As HttpListenerResponse = pContext.Response
            Dim myMessageForUser As Byte() = Encoding.UTF8.GetBytes(pMessageForUser)
            ' ContentLength64 is set before the body is written, as HttpListenerResponse requires
            ' the length to be fixed before output starts.
            myHttpListenerResponse.ContentLength64 = myMessageForUser.Length
            Dim myStream As Stream = myHttpListenerResponse.OutputStream
            myStream.Write(myMessageForUser, 0, myMessageForUser.Length)
            myStream.Close()
            ' The response stays open for three seconds after the body is written, and only then
            ' is it closed.
            Threading.Thread.Sleep(3000)
            myHttpListenerResponse.Close()
        Catch ex As Exception
            My.Computer.FileSystem.WriteAllText(sLogdatei, Now.ToString & " Error in httpKomoot.vb:ShowUserMessage: " & ex.Message + vbNewLine, True)
        End Try
    End Sub
    ''' <summary>
    ''' Posts the raw file bytes with the stored access token. It returns 0 on success, or a cn
    ''' constant for a missing or unreadable file, HTTP 400, 401 or 403, connection failures and
    ''' other errors.
    ''' </summary>
    Public Function fileupload() As Integer
        Dim Req As HttpWebRequest

        Dim tFileContent() As Byte
        Dim ms As MemoryStream
        Dim wc As String = ""
        Dim responseContent As String


        fileupload = 0
        If Not File.Exists(My.Application.Info.DirectoryPath & "\" & Uploadfile) Then
            fileupload = cnUploaddateiNichtGefunden
        Else
            ' Only .fit and .tcx set a data type. Any other extension leaves wc empty, so the URL
            ' ends in data_type= with no value.
            If Uploadfile.ToLower.EndsWith(".fit") Then
                wc = "fit"
            ElseIf Uploadfile.ToLower.EndsWith(".tcx") Then
                wc = "tcx"
            End If
            Try
                tFileContent = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\" & Uploadfile)
            Catch ex As Exception
                Return cnFehlerhafteUploaddatei
            End Try
            Try
                ' This sets a process-wide ServicePointManager flag, so it also affects other HTTP
                ' requests in the program.
                ServicePointManager.Expect100Continue = True

                Req = WebRequest.Create(ServiceUrl(sUploadURL & wc))
                Req.Method = "POST"
                Req.UserAgent = "info.fitfilerepairtool"
                Req.ContentType = "application/octet-stream"
                With Req
                    .Headers.Add("Authorization", String.Format("Bearer {0}", sAccess_token))
                    .KeepAlive = True
                    'stream the file contents in the POST data
                    ms = New MemoryStream
                    ms.Write(tFileContent, 0, tFileContent.Length)
                    ' ContentLength must be set before GetRequestStream is called. The file bytes
                    ' are then copied through the MemoryStream into the request body.
                    .ContentLength = ms.Length
                    Using stream = Req.GetRequestStream()
                        ms.WriteTo(stream)
                    End Using
                    ms.Close()
                    'get the response.
                    Dim sr = New StreamReader(Req.GetResponse().GetResponseStream())
                    responseContent = sr.ReadToEnd()
                    ' An HTTP 202 Accepted response is reported as
                    ' cnGC_AktivitaetBereitsVorhanden. Any other success status leaves the result
                    ' at 0.
                    If DirectCast(Req.GetResponse(), HttpWebResponse).StatusCode = HttpStatusCode.Accepted Then
                        fileupload = cnGC_AktivitaetBereitsVorhanden 'tour is saved in Komoot Profile
                    End If
                End With
                Req = Nothing
            Catch ex As WebException
                ' The status is detected by searching the exception message for the code in
                ' parentheses. Any WebException without 400, 401 or 403 in its message, including
                ' timeouts and DNS failures, is reported as cnVerbindungsfehler.
                If ex.Message.Contains("(400)") Then
                    fileupload = cnKomootBadRequest_400
                ElseIf ex.Message.Contains("(401)") Then
                    fileupload = cnKomootUnauthorized_401
                ElseIf ex.Message.Contains("(403)") Then
                    fileupload = cnKomootForbidden_403
                Else
                    fileupload = cnVerbindungsfehler
                End If
            Catch ex As Exception
                fileupload = cnSonstigerFehler
            End Try
        End If
    End Function

End Class
