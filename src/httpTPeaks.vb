Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Security.Cryptography

Public Class HttpTPeaks

    Private ReadOnly Uploadfile As String
    Private ReadOnly sAccess_token As String = ""
    Private ReadOnly sRefresh_token As String = ""
    Private ReadOnly sExpires_in As String = ""

    Private iStatus As Integer = 0
    Private iTimeOut As Integer = 90
    Const sInitAuthorizationUrl As String = "https://oauth.trainingpeaks.com/OAuth/Authorize"
    Const sAuthorizationUrl As String = "https://oauth.trainingpeaks.com/oauth/token"
    Const sUploadURL As String = "https://api.trainingpeaks.com/v3/file"
    Const sClientID As String = "YOUR_CLIENT_ID"
    Const sClientSecret As String = "YOUR_CLIENT_SECRET"


    Public ReadOnly Property AccessToken As String
        Get
            Return sAccess_token
        End Get
    End Property


    ''' <summary>
    ''' Obtains a usable TrainingPeaks access token and reports the outcome through pRet, which
    ''' stays 0 on success. If the credential file exists, its refresh token is always exchanged for
    ''' a fresh access token. If there is no file, a browser login with a local redirect listener is
    ''' run instead. A failed refresh exits with an error code and does not fall back to the browser
    ''' login.
    ''' </summary>
    Public Sub New(pUploadfile As String, ByRef pRet As Integer)
        ' This local hides the field of the same name, so the token requests made here never touch
        ' the status that OnUploadValuesCompleted writes for uploads.
        Dim iStatus As Integer
        Dim sResult As String = ""
        Dim postdata As New System.Collections.Specialized.NameValueCollection
        Dim KeyValue As String()
        Dim streamReader As TextReader = Nothing
        Dim des As New System.Security.Cryptography.DESCryptoServiceProvider

        pRet = 0
        Uploadfile = pUploadfile
        ' The DES provider is given its key and IV before the credential file is read, because the
        ' same provider is passed to ReadCredentialText.
        des.Key = System.Text.Encoding.ASCII.GetBytes("CHANGEME")
        des.IV = System.Text.Encoding.ASCII.GetBytes("12345678")

        '******************************************************
        'Zugangsdaten vorhanden ?
        If File.Exists(My.Application.Info.DirectoryPath & "\trainingpeaks.cred") Then
            '******************************************************
            'Zugangsdaten vorhanden

            Try
                ' The credential text holds three lines in a fixed order: refresh token, access
                ' token, expiry. WriteCredentials must keep that order. A missing line leaves the
                ' field as Nothing, and a read error leaves the fields unchanged.
                streamReader = New StringReader(httpStrava.ReadCredentialText(My.Application.Info.DirectoryPath & "\trainingpeaks.cred", des))

                sRefresh_token = streamReader.ReadLine()
                sAccess_token = streamReader.ReadLine()
                sExpires_in = streamReader.ReadLine()

            Catch ex As Exception
            Finally
                Try
                    If streamReader IsNot Nothing Then
                        streamReader.Close()
                    End If
                Catch ex As Exception
                    streamReader = Nothing
                End Try
            End Try

            '**********************************************************************************
            'Prüfen, ob Access Token aktualisiert werden muß
            If sRefresh_token = "" Then
                pRet = cnTPeaksNoRefreshToken
                Exit Sub
            End If

            iStatus = 0
            sResult = ""
            postdata.Clear()
            postdata("client_id") = sClientID
            postdata("client_secret") = sClientSecret
            postdata("refresh_token") = sRefresh_token
            postdata("grant_type") = "refresh_token"

            ' The False flag sends no Bearer header, because this request is what obtains the
            ' token.
            sResult = GetResponseFromURL_POST(sAuthorizationUrl, postdata, False, iStatus)

            If iStatus = 200 Then
                ' The JSON reply is flattened rather than parsed: quotes and braces are removed,
                ' pairs are split at commas, and key and value are split at the colon. For
                ' example, {"access_token":"abc","expires_in":3600} becomes access_token:abc and
                ' expires_in:3600. Keys not listed below are ignored.
                sResult = sResult.Replace(Chr(34), "")
                sResult = sResult.Replace(Chr(123), "")
                sResult = sResult.Replace(Chr(125), "")
                Dim Result_array As String() = sResult.Split(Chr(44))
                For Each wert As String In Result_array
                    KeyValue = wert.Split(Chr(58))
                    Select Case KeyValue(0)
                        Case "refresh_token"
                            sRefresh_token = KeyValue(1)
                        Case "access_token"
                            sAccess_token = KeyValue(1)
                        Case "expires_in"
                            sExpires_in = KeyValue(1)
                    End Select
                Next wert

                Try
                    ' The refreshed tokens are written straight back. TrainingPeaks may return a
                    ' new refresh token, and the next start needs it. A write failure is reported
                    ' in pRet, but the token in memory can still be used.
                    httpStrava.WriteCredentials(My.Application.Info.DirectoryPath & "\trainingpeaks.cred", sRefresh_token, sAccess_token, sExpires_in)

                Catch ex As Exception
                    pRet = cnTPeaksAccessTokenSpeichernFehler
                End Try
            Else
                pRet = cnTPeaksTokenRefreshError
                Exit Sub
            End If
            '********************************************************************+
        End If

        '******************************************************
        'Sonst TrainingPeaks anmelden und Zugriff bestätigen

        If sAccess_token = "" Then
            Dim _httpListener As Net.HttpListener
            ' Listening on an http prefix without administrator rights needs a URL reservation for
            ' the current user. The reservation is attempted only when it is missing, and its
            ' failure is ignored because Start below reports the problem.
            If Not IsSetURLACL("http://localhost:32223/token_exchange_tp/") Then
                Try
                    Add_URLACL("http://localhost:32223/token_exchange_tp/", Environment.UserDomainName, Environment.UserName)
                Catch ex As Exception
                End Try
            End If
            _httpListener = New Net.HttpListener()
            _httpListener.Prefixes.Add("http://localhost:32223/token_exchange_tp/")
            Try
                _httpListener.Start()
            Catch ex As Exception
                My.Computer.FileSystem.WriteAllText(sLogdatei, Now.ToString & " " & "TPeaksInit failed " & ex.Message & vbNewLine, True)
                ' A listener that cannot start is treated as missing rights, which usually means
                ' the URL reservation could not be added.
                pRet = cnTPeaksAdminRechteNotwendig
                _httpListener.Close()
                Exit Sub
            End Try
            Try
                'Browseraufruf: Einloggen + App registrieren, um Authentifizierungs-Code zu erhalten
                Dim sAuthorizationRequestUrl As String = $"https://oauth.trainingpeaks.com/OAuth/Authorize?client_id={sClientID}&redirect_uri={"http://localhost:32223/token_exchange_tp/"}&response_type=code&approval_prompt=force&scope=file:write"
                System.Diagnostics.Process.Start(ServiceUrl(sAuthorizationRequestUrl))

                Dim _httpListenerContext As Net.HttpListenerContext
                Dim _httpListenerRequest As System.Net.HttpListenerRequest
                Dim sAuthorization_Code As String = ""
                Dim sMessageForUser As String

                ' GetContext blocks until the browser is redirected back to the local prefix.
                ' There is no timeout, so the constructor waits as long as the user takes to
                ' answer in the browser.
                _httpListenerContext = _httpListener.GetContext()
                'Authentifizierungs-Code per Get Parameter lesen und Benutzer anzeigen
                _httpListenerRequest = _httpListenerContext.Request
                ' A refusal by the user arrives as an error parameter instead of a code. The
                ' browser is told, and pRet carries the refusal code.
                If _httpListenerRequest.Url.Query.ToLower.Contains("error=access_denied") Then
                    sMessageForUser = "<HTML><HEAD><TITLE>Fit File Repair Tool</TITLE></HEAD><BODY style='font-family: Tahoma,Arial,sans-serif; font-size: 13px;'><br />" _
                        & "&nbsp;&nbsp;Sorry, the application 'Fit File Repair Tool' could <strong>not registered</strong> in your TrainingPeaks profile.</BODY></HTML>"
                    ShowUserMessage(sMessageForUser, _httpListenerContext)
                    pRet = cnTPeaksInitAccessDenied
                    Exit Sub
                End If
                Dim idx As Integer = -1
                ' The code is searched for in a lowercased copy, but cut from the original query
                ' so its case is kept. For example, ?code=AB%2Fc&scope=x gives AB%2Fc, which
                ' UrlDecode below turns into AB/c. If the query has neither code nor error,
                ' nothing is done and the access token stays empty.
                idx = _httpListenerRequest.Url.Query.ToLower().IndexOf("code=")
                If idx > -1 Then
                    '***********************************************************************************
                    sAuthorization_Code = _httpListenerRequest.Url.Query.Substring(idx + 5).Split("&"c)(0)
                    sMessageForUser = "<HTML><HEAD><TITLE>Fit File Repair Tool</TITLE></HEAD><BODY style='font-family: Tahoma,Arial,sans-serif; font-size: 13px;'><br />" _
                             & "&nbsp;&nbsp;Thank you. The application 'Fit File Repair Tool' is now <strong>registered</strong> in your TrainingPeaks profile.</BODY></HTML>"
                    ' The browser gets its answer before the listener is stopped, because closing
                    ' the listener first would drop the pending response.
                    ShowUserMessage(sMessageForUser, _httpListenerContext)
                    _httpListener.Stop()
                    _httpListenerRequest = Nothing
                    _httpListenerContext = Nothing
                    _httpListener.Close()
                    '***********************************************************************************
                    'Authentifizierungs-Code in Access Token umwandeln

                    iStatus = 0
                    sResult = ""
                    postdata.Clear()
                    postdata("client_id") = sClientID
                    postdata("grant_type") = "authorization_code"
                    postdata("code") = System.Web.HttpUtility.UrlDecode(sAuthorization_Code)
                    postdata("redirect_uri") = "http://localhost:32223/token_exchange_tp/"
                    postdata("client_secret") = sClientSecret

                    ' The authorization code is exchanged for the token pair. The reply is
                    ' flattened the same way as the refresh reply above.
                    sResult = GetResponseFromURL_POST(sAuthorizationUrl, postdata, False, iStatus)

                    If iStatus = 200 Then
                        sResult = sResult.Replace(Chr(34), "")
                        sResult = sResult.Replace(Chr(123), "")
                        sResult = sResult.Replace(Chr(125), "")
                        Dim Result_array As String() = sResult.Split(Chr(44))
                        For Each wert As String In Result_array
                            KeyValue = wert.Split(Chr(58))
                            Select Case KeyValue(0)
                                Case "refresh_token"
                                    sRefresh_token = KeyValue(1)
                                Case "access_token"
                                    sAccess_token = KeyValue(1)
                                Case "expires_in"
                                    sExpires_in = KeyValue(1)
                            End Select
                        Next wert

                        Try
                            httpStrava.WriteCredentials(My.Application.Info.DirectoryPath & "\trainingpeaks.cred", sRefresh_token, sAccess_token, sExpires_in)

                        Catch ex As Exception
                            pRet = cnTPeaksAccessTokenSpeichernFehler
                        End Try
                    Else
                        pRet = cnTPeaksAnforderungAccessTokenFehler
                    End If
                End If

            Catch ex As Exception
                ' Any exception in the browser flow is logged and reported as a token request
                ' failure. The listener is closed here only if it is still listening.
                My.Computer.FileSystem.WriteAllText(sLogdatei, Now.ToString & " " & "Error in httpTPeaks.vb:New: " & ex.Message & vbNewLine, True)
                If Not IsNothing(_httpListener) AndAlso _httpListener.IsListening Then
                    _httpListener.Close()
                End If
                pRet = cnTPeaksAnforderungAccessTokenFehler
            End Try
            '**************************************************
            '  Ende: Browser Anmelden + Zugriff bestätigen
        End If
    End Sub

    ''' <summary>
    ''' Starts an asynchronous POST and then blocks by polling, so it returns a status code, not the
    ''' body. The shared iStatus field is reset to 0 first, and OnUploadValuesCompleted sets it to
    ''' 200 or an error code when the request ends.
    ''' </summary>
    Function GetResponseFromURL_POST_asynchron(pUrl As String, pParameter As NameValueCollection, pSetAccessToken As Boolean) As Integer
        Dim iTimeCount As Integer
        Dim _url As Uri

        iStatus = 0
        Using _webClient = New WebClient
            AddHandler _webClient.UploadValuesCompleted, AddressOf OnUploadValuesCompleted
            If pSetAccessToken Then
                ' The Bearer header uses the token obtained in the constructor, so the object must
                ' have been built successfully before an upload.
                _webClient.Headers.Add("Authorization", "Bearer " & AccessToken)
            End If
            Try
                _url = New Uri(ServiceUrl(pUrl))
                _webClient.UploadValuesAsync(_url, "POST", pParameter)
            Catch ex As System.Net.WebException
                ' Only errors raised while starting the request are caught here. Errors in the
                ' transfer itself reach OnUploadValuesCompleted. TrainingPeaks answers 422 for an
                ' activity it already has.
                If ex.Message.Contains("(422)") Then
                    iStatus = cnGC_AktivitaetBereitsVorhanden
                End If
            Catch ex As Exception
                My.Computer.FileSystem.WriteAllText(Module1.sLogdatei, Now.ToString & " " & "Error in httpTPeaks.vb:GetResponseFromURL_POST: " & ex.Message & vbNewLine, True)
                iStatus = 0
            End Try
        End Using
        '****************************************************************
        'Auf Upload-Response warten (max. für iTimeout Sekunden)
        With Me
            ' The loop checks once a second for up to iTimeOut seconds, about 90 with the default.
            ' It ends as soon as iStatus becomes greater than zero, and a status still at 0
            ' afterwards is reported as a timeout.
            For iTimeCount = 1 To iTimeOut
                If iStatus > 0 Then Exit For
                Threading.Thread.Sleep(1000)
            Next
        End With
        If iStatus = 0 Then
            iStatus = cnTPeaksTimeout
        End If

        Return iStatus
    End Function

    ''' <summary>
    ''' Sends a synchronous form POST and returns the response body decoded with the system default
    ''' encoding, or an empty string on failure. pStatus is 200 on success, the already-exists code
    ''' for a 422, and 0 for any other error. Callers must check pStatus before they parse the body.
    ''' </summary>
    Function GetResponseFromURL_POST(pUrl As String, pParameter As NameValueCollection, pSetAccessToken As Boolean, ByRef pStatus As Integer) As String
        Dim _byteResponse As Byte() = Nothing
        Dim sResult As String = ""

        pStatus = 200
        Using _webClient = New WebClient
            If pSetAccessToken Then
                _webClient.Headers.Add("Authorization", "Bearer " & AccessToken)
            End If
            Try
                _byteResponse = _webClient.UploadValues(ServiceUrl(pUrl), "POST", pParameter)
                sResult = Encoding.Default.GetString(_byteResponse)
            Catch ex As Net.WebException
                ' WebClient gives the HTTP status only inside the exception text, so the 422 case
                ' is recognised by the code in parentheses in the message.
                If ex.Message.Contains("(422)") Then
                    pStatus = cnGC_AktivitaetBereitsVorhanden
                Else
                    pStatus = 0
                End If
            Catch ex As Exception
                My.Computer.FileSystem.WriteAllText(Module1.sLogdatei, Now.ToString & " " & "Error in httpTPeaks.vb:GetResponseFromURL_POST: " & ex.Message & vbNewLine, True)
                pStatus = 0
            End Try
        End Using
        Return sResult
    End Function
    ''' <summary>
    ''' Completion handler for the asynchronous upload. It sets the shared iStatus to a non-zero
    ''' result that ends the wait loop in GetResponseFromURL_POST_asynchron. A cancelled request and
    ''' any error other than 422 map to the general error code.
    ''' </summary>
    Sub OnUploadValuesCompleted(sender As Object, e As AsyncCompletedEventArgs)
        If e.Cancelled Then
            iStatus = cnSonstigerFehler
        Else
            If e.Error IsNot Nothing Then
                If e.Error.Message.Contains("(422)") Then
                    iStatus = cnGC_AktivitaetBereitsVorhanden
                Else
                    iStatus = cnSonstigerFehler
                End If
            Else
                iStatus = 200
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends an HTML page to the browser tab that made the redirect. The text is encoded as UTF-8
    ''' and ContentLength64 is set before writing, so the browser knows the whole reply has arrived.
    ''' </summary>
    Sub ShowUserMessage(ByVal pMessageForUser As String, ByVal pContext As System.Net.HttpListenerContext)
        Try
            Dim _httpListenerResponse As HttpListenerResponse = pContext.Response
            Dim _buffer As Byte() = Encoding.UTF8.GetBytes(pMessageForUser)
            _httpListenerResponse.ContentLength64 = _buffer.Length
            Dim _output As Stream = _httpListenerResponse.OutputStream
            _output.Write(_buffer, 0, _buffer.Length)
            _output.Close()
            ' The pause before closing the response gives the browser time to show the page before
            ' the connection is closed and the listener is stopped.
            Threading.Thread.Sleep(3000)
            _httpListenerResponse.Close()
        Catch ex As Exception
            My.Computer.FileSystem.WriteAllText(sLogdatei, Now.ToString & " " & "Error in httpTPeaks.vb:ShowUserMessage: " & ex.Message & vbNewLine, True)
        End Try
    End Sub

    ''' <summary>
    ''' Uploads the file named in the constructor, resolved against the application directory, as a
    ''' Base64 string in a form POST titled with pAktivitaetsName. It returns 0 on success,
    ''' otherwise a code for the missing file, an unreadable file, a timeout, an existing activity,
    ''' a connection failure or another error.
    ''' </summary>
    Function fileupload(pAktivitaetsName As String) As Integer
        Dim _postData As NameValueCollection = New NameValueCollection()
        Dim status As Integer
        Dim iUploadError As Integer = 0

        Dim base64File As String
        Dim byteFile As Byte()

        If File.Exists(My.Application.Info.DirectoryPath & "\" & Uploadfile) Then
            Try
                byteFile = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\" & Uploadfile)
            Catch ex As Exception
                My.Computer.FileSystem.WriteAllText(Module1.sLogdatei, Now.ToString & " " & "Error in httpTPeaks.vb:fileupload File.ReadAllBytes: " & ex.Message & vbNewLine, True)
                Return cnFehlerhafteUploaddatei
            End Try
            Try
                base64File = Convert.ToBase64String(byteFile)
            Catch ex As Exception
                My.Computer.FileSystem.WriteAllText(Module1.sLogdatei, Now.ToString & " " & "Error in httpTPeaks.vb:fileupload Convert.ToBase64String: " & ex.Message & vbNewLine, True)
                Return cnFehlerhafteUploaddatei
            End Try

            ' TrainingPeaks takes the file content in the Data field as Base64 text. Filename
            ' passes on the name as given, which tells the service the file type by its extension.
            _postData("UploadClient") = sClientID
            _postData("Filename") = Uploadfile
            _postData("Data") = base64File
            _postData("Title") = pAktivitaetsName
            Try
                status = GetResponseFromURL_POST_asynchron(sUploadURL, _postData, True)
                ' The status from the POST is turned into this method's return codes. A 200 leaves
                ' iUploadError at 0, and any other status becomes the general error code.
                If status = cnGC_AktivitaetBereitsVorhanden Then
                    iUploadError = cnGC_AktivitaetBereitsVorhanden
                ElseIf status = cnTPeaksTimeout Then
                    iUploadError = cnTPeaksTimeout
                ElseIf status <> 200 Then
                    iUploadError = cnSonstigerFehler
                End If

            Catch ex As Exception
                iUploadError = cnVerbindungsfehler
            End Try
        Else
            iUploadError = cnUploaddateiNichtGefunden
        End If
        Return iUploadError

    End Function

End Class
