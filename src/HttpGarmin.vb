' Signs in to Garmin Connect, uploads an activity file and signs out, over plain HttpWebRequest
' calls. One CookieContainer carries the session across all requests, so a login method must
' succeed before GarminUpload or GarminLogout can act as the signed-in user. GarminLogin posts the
' SSO form and then follows the returned redirects by hand, using the GET and POST helpers.
' GarminLogin_alt sets sCID, which GarminLogout puts into its URL. Each public step returns 0 on
' success or one of the cn* result codes.
Imports System.Net
Imports System.IO
Imports System.Xml
Imports System.Web
Imports System.Text

Public Class HttpGarmin

    ''' <summary>
    ''' Both login variants post to this URL, and GarminLogin_alt also fetches it with the scheme
    ''' switched to http.
    ''' </summary>
    Private Const loginURL As String = "https://sso.garmin.com/sso/login"
    Private Const uploadURL As String = "https://connect.garmin.com/modern/"
    Dim Username As String
    Dim Password As String
    Dim Uploadfile As String
    ''' <summary>
    ''' Only GarminLogin_alt assigns this. If it never runs, String.Format renders Nothing as empty
    ''' text, so the logout URL ends in "cid=".
    ''' </summary>
    Dim sCID As String
    ''' <summary>
    ''' Every request made through this instance shares this container, so cookies set by one
    ''' response go out on all later requests.
    ''' </summary>
    Dim cookieCon As New CookieContainer

    ''' <summary>
    ''' Only stores the arguments and makes no network call. Uploadfile is taken relative to the
    ''' application directory.
    ''' </summary>
    Sub New(pUsername As String, pPassword As String, pUploadfile As String)
        Username = pUsername
        Password = pPassword
        Uploadfile = pUploadfile
    End Sub

    ''' <summary>
    ''' pStatus and pHttpWebResponse are ByRef so callers can check the status and read headers such
    ''' as Location. With pAllow_redirects False, a redirect itself is what comes back.
    ''' </summary>
    Public Function GetResponseFromURL_GET(url As String, ByRef pCookieCon As CookieContainer, ByRef pStatus As Integer, Optional pAllow_redirects As Boolean = True, Optional ByRef pHttpWebResponse As HttpWebResponse = Nothing) As String
        Dim wr As HttpWebRequest = CType(WebRequest.Create(ServiceUrl(url)), HttpWebRequest)
        wr.Method = "GET"
        wr.AllowAutoRedirect = pAllow_redirects
        wr.CookieContainer = pCookieCon
        Dim response2 As HttpWebResponse
        Try
            response2 = CType(wr.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            ' An error status such as 404 is returned in pStatus like any other.
            response2 = CType(ex.Response, HttpWebResponse)
        End Try
        ' The HttpStatusCode enum widens to Integer here, so HttpStatusCode.Found is stored as 302
        ' and OK as 200.
        pStatus = response2.StatusCode
        pHttpWebResponse = response2
        ' No encoding is given, so the reader uses its default. The POST helper decodes with code
        ' page 1252 instead.
        Dim sr As StreamReader = New StreamReader(response2.GetResponseStream())
        Return sr.ReadToEnd
    End Function

    ''' <summary>
    ''' WebException is not caught here, so an error status or a network failure propagates into the
    ''' caller's catch block.
    ''' </summary>
    Public Function GetResponseFromURL_POST(url As String, pParameter As String, ByRef pCookieCon As CookieContainer, ByRef pStatus As Integer, Optional pAllow_redirects As Boolean = True) As String
        Dim wr As HttpWebRequest = CType(WebRequest.Create(ServiceUrl(url)), HttpWebRequest)
        wr.Method = "POST"
        wr.ContentType = "application/x-www-form-urlencoded"
        wr.CookieContainer = pCookieCon
        wr.KeepAlive = True
        wr.AllowAutoRedirect = pAllow_redirects

        ' ASCII encoding means pParameter must already be URL-encoded. Callers encode the user
        ' name and password with HttpUtility.UrlEncode for this reason.
        Dim data As Byte() = Encoding.ASCII.GetBytes(pParameter)
        ' ContentLength has to be set before GetRequestStream opens the body.
        wr.ContentLength = data.Length
        Dim newStream As Stream = wr.GetRequestStream
        newStream.Write(data, 0, data.Length)
        newStream.Flush()
        newStream.Close()
        Dim response As HttpWebResponse = CType(wr.GetResponse(), HttpWebResponse)
        Dim enc As Encoding = Encoding.GetEncoding(1252)
        Dim sr As StreamReader = New StreamReader(response.GetResponseStream(), enc)
        Dim result As String = sr.ReadToEnd
        pStatus = response.StatusCode
        Return result
    End Function

    ''' <summary>
    ''' Fetches the login page over http only to collect cookies, and discards that response. It
    ''' then posts the login form and cuts the cid value out of the returned page.
    ''' </summary>
    Function GarminLogin_alt() As Integer
        Dim ret As Integer = 0
        Dim sResponse As String = ""
        Try
            Dim wrx As HttpWebRequest = CType(WebRequest.Create(loginURL.Replace("https://", "http://")), HttpWebRequest)
            wrx.Method = "GET"
            wrx.CookieContainer = cookieCon
            wrx.KeepAlive = True
            Dim responsex As HttpWebResponse = CType(wrx.GetResponse(), HttpWebResponse)
            Dim wr As HttpWebRequest = CType(WebRequest.Create(loginURL), HttpWebRequest)
            wr.Method = "POST"
            wr.ContentType = "application/x-www-form-urlencoded"
            wr.CookieContainer = cookieCon
            wr.KeepAlive = True
            Dim sParameter As String = String.Format("login=login&login%3AloginUsernameField={0}&login%3Apassword={1}&login%3AsignInButton=SignIn&login%3ArememberMe=false&javax.faces.ViewState=j_id1", HttpUtility.UrlEncode(Username), HttpUtility.UrlEncode(Password))
            Dim data As Byte() = Encoding.ASCII.GetBytes(sParameter)
            wr.ContentLength = data.Length
            Dim newStream As Stream = wr.GetRequestStream
            newStream.Write(data, 0, data.Length)
            newStream.Flush()
            newStream.Close()
            Dim response As HttpWebResponse = CType(wr.GetResponse(), HttpWebResponse)
            Dim enc As Encoding = Encoding.GetEncoding(1252)
            Dim sr As StreamReader = New StreamReader(response.GetResponseStream(), enc)
            sResponse = sr.ReadToEnd

            ' The cid value lies between the first "cid=" and the last signOutLink quote. For
            ' …?cid=ABC" id="signOutLink, i lands on A after adding 4, j on the quote, and
            ' Substring yields "ABC". If neither marker is found, the length comes out negative,
            ' Substring throws, and the catch returns cnVerbindungsfehler.
            Dim start As String = "cid="
            Dim finish As String = """ id=""signOutLink"
            Dim i As Integer
            Dim j As Integer
            i = sResponse.IndexOf(start)
            j = sResponse.LastIndexOf(finish)
            i = i + 4
            sCID = sResponse.Substring(i, j - i)


        Catch ex As Exception
            ret = cnVerbindungsfehler
        End Try

        ' Runs after the Try block and overrides its result. A page that still has the user-name
        ' field means the login form came back, so the credentials were refused.
        If sResponse.Contains("login:loginUsernameField") Then
            ret = cnFalscheLoginDaten
        End If

        Return ret
    End Function


    ''' <summary>
    ''' Same SSO post as GarminLogin, but redirects are followed automatically and the modern page
    ''' must answer 200.
    ''' </summary>
    Function GarminLogin_original() As Integer
        Dim ret As Integer = 0
        Dim sResponse As String = ""
        Dim iStatus As Integer = 0
        Dim sResult As String = ""

        Try
            ' Credentials are URL-encoded, while the literal service URLs in the template stay as
            ' they are.
            Dim sParameter As String = "service=https://connect.garmin.com/modern&clientId=GarminConnect&gauthHost=https://sso.garmin.com/sso&consumeServiceTicket=false"
            sParameter = sParameter & "&username={0}&password={1}&_eventId=submit&embed=true"
            sParameter = String.Format(sParameter, HttpUtility.UrlEncode(Username), HttpUtility.UrlEncode(Password))

            iStatus = 0
            sResult = ""
            sResult = GetResponseFromURL_POST(loginURL, sParameter, cookieCon, iStatus, True)
            ' The Catch block matches these exact message strings, so changing a message text
            ' changes which result code is returned.
            If Not (iStatus = 200) Then
                Throw New ApplicationException("garmin_login_error")
            End If
            If sResult.Contains("= ""FAIL""") Then
                Throw New ApplicationException("Invalid login")
            End If
            ' Or does not short-circuit in VB, so both Contains checks always run, which is
            ' harmless here.
            If sResult.Contains("ACCOUNT_LOCKED") Or sResult.Contains("account_locked") Then
                Throw New ApplicationException("Account Locked")
            End If
            If sResult.Contains("renewPassword") Then
                Throw New ApplicationException("Reset password")
            End If

            Dim response As HttpWebResponse = Nothing
            sResult = GetResponseFromURL_GET("https://connect.garmin.com/modern", cookieCon, iStatus, True, response)
            If Not (iStatus = 200) Then
                Throw New ApplicationException("garmin_login_error")
            End If

        Catch ex As Exception
            ' Only "Invalid login" maps to cnFalscheLoginDaten. A locked account, a forced
            ' password reset and every other failure return cnVerbindungsfehler. Each branch
            ' appends one timestamped line to sLogdatei.
            If ex.Message = "Invalid login" Then
                My.Computer.FileSystem.WriteAllText(sLogdatei, Now.ToString & " Garmin login failed: Invalid login " & vbCrLf, True)
                ret = cnFalscheLoginDaten 'garmin login error
            ElseIf ex.Message = "Account Locked" Then
                My.Computer.FileSystem.WriteAllText(sLogdatei, Now.ToString & " Garmin login failed: Account locked " & vbCrLf, True)
                ret = cnVerbindungsfehler 'garmin anderer Fehler
            ElseIf ex.Message = "Reset password" Then
                My.Computer.FileSystem.WriteAllText(sLogdatei, Now.ToString & " Garmin login failed: Reset password " & vbCrLf, True)
                ret = cnVerbindungsfehler 'garmin anderer Fehler
            Else
                My.Computer.FileSystem.WriteAllText(sLogdatei, Now.ToString & " Garmin login failed " & vbCrLf, True)
                ret = cnVerbindungsfehler   'garmin anderer Fehler
            End If
        End Try

        If sResponse.Contains("login:loginUsernameField") Then
            ret = cnFalscheLoginDaten
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Redirects are disabled for the form post and for the first GET of /modern, which must answer
    ''' 302. The redirect chain is then walked manually through the Location headers.
    ''' </summary>
    Function GarminLogin() As Integer
        Dim ret As Integer = 0
        Dim sResponse As String = ""
        Dim iStatus As Integer = 0
        Dim sResult As String = ""

        Try
            Dim sParameter As String = "service=https://connect.garmin.com/modern&clientId=GarminConnect&gauthHost=https://sso.garmin.com/sso&consumeServiceTicket=false"
            sParameter = sParameter & "&username={0}&password={1}&_eventId=submit&embed=true"
            sParameter = String.Format(sParameter, HttpUtility.UrlEncode(Username), HttpUtility.UrlEncode(Password))

            iStatus = 0
            sResult = ""
            sResult = GetResponseFromURL_POST(loginURL, sParameter, cookieCon, iStatus, False)
            If Not (iStatus = 200) Then
                Throw New ApplicationException("garmin_login_error")
            End If
            If sResult.Contains("= ""FAIL""") Then
                Throw New ApplicationException("Invalid login")
            End If
            If sResult.Contains("ACCOUNT_LOCKED") Or sResult.Contains("account_locked") Then
                Throw New ApplicationException("Account Locked")
            End If
            If sResult.Contains("renewPassword") Then
                Throw New ApplicationException("Reset password")
            End If

            Dim response As HttpWebResponse = Nothing
            sResult = GetResponseFromURL_GET("https://connect.garmin.com/modern", cookieCon, iStatus, False, response)
            If Not (iStatus = 302) Then
                Throw New ApplicationException("garmin_login_error")
            End If

            Dim URLbasis As String = "https://connect.garmin.com"
            Dim sUrl As String
            ' Follows at most seven hops. A relative Location is joined to the host of the last
            ' absolute URL. If no hop returns 200 or 404 within seven tries, the loop just ends
            ' and ret stays 0.
            For i = 1 To 7
                ' A response without a Location header leaves sUrl as Nothing, so StartsWith
                ' throws and the catch returns cnVerbindungsfehler.
                sUrl = response.Headers("location")
                If sUrl.StartsWith("/") Then
                    sUrl = URLbasis & sUrl
                End If
                URLbasis = Join(Split(sUrl, "/", 4).Take(3).ToArray, "/")
                sResult = GetResponseFromURL_GET(sUrl, cookieCon, iStatus, True, response)
                ' A 404 also ends the walk, because the GET helper turns error responses into
                ' status codes instead of exceptions.
                If iStatus = 200 Or iStatus = 404 Then
                    Exit For
                End If
            Next

        Catch ex As Exception
            If ex.Message = "Invalid login" Then
                My.Computer.FileSystem.WriteAllText(sLogdatei, Now.ToString & " Garmin login failed: Invalid login " & vbCrLf, True)
                ret = cnFalscheLoginDaten 'garmin login error
            ElseIf ex.Message = "Account Locked" Then
                My.Computer.FileSystem.WriteAllText(sLogdatei, Now.ToString & " Garmin login failed: Account locked " & vbCrLf, True)
                ret = cnVerbindungsfehler 'garmin anderer Fehler
            ElseIf ex.Message = "Reset password" Then
                My.Computer.FileSystem.WriteAllText(sLogdatei, Now.ToString & " Garmin login failed: Reset password " & vbCrLf, True)
                ret = cnVerbindungsfehler 'garmin anderer Fehler
            Else
                My.Computer.FileSystem.WriteAllText(sLogdatei, Now.ToString & " Garmin login failed " & vbCrLf, True)
                ret = cnVerbindungsfehler   'garmin anderer Fehler
            End If
        End Try

        If sResponse.Contains("login:loginUsernameField") Then
            ret = cnFalscheLoginDaten
        End If

        Return ret
    End Function



    ''' <summary>
    ''' A missing file or unreadable content returns early, before any network call. The body goes
    ''' out as multipart/form-data, and a reply mentioning a duplicate activity returns
    ''' cnGC_AktivitaetBereitsVorhanden.
    ''' </summary>
    Function GarminUpload() As Integer
        Dim ret As Integer = 0
        If Not File.Exists(My.Application.Info.DirectoryPath & "\" & Uploadfile) Then
            Return cnUploaddateiNichtGefunden
        End If

        Dim sXMLInhalt As String
        Dim byteUploadFile As Byte()

        ' The extension test is case-insensitive, so ".FIT" also uploads the raw bytes.
        If Uploadfile.ToLower.EndsWith(".fit") Then
            Try
                byteUploadFile = File.ReadAllBytes(My.Application.Info.DirectoryPath & "\" & Uploadfile)
            Catch ex As Exception
                Return cnFehlerhafteUploaddatei 'Hochladedatei nicht lesbar
            End Try
        Else
            Try
                ' Non-FIT files are parsed as XML. MoveToContent skips the declaration, so only
                ' the root element is uploaded, with whitespace nodes dropped and the text
                ' encoded as UTF-8, as XML without a declaration is read.
                Using reader As XmlTextReader = New XmlTextReader(My.Application.Info.DirectoryPath & "\" & Uploadfile)
                    reader.WhitespaceHandling = WhitespaceHandling.None
                    reader.MoveToContent()
                    sXMLInhalt = reader.ReadOuterXml
                    byteUploadFile = Text.Encoding.UTF8.GetBytes(sXMLInhalt)
                End Using
            Catch ex As Exception
                Return cnFehlerhafteUploaddatei 'Hochladedatei nicht lesbar
            End Try
        End If


        Try
            Dim wr As HttpWebRequest = CType(WebRequest.Create(ServiceUrl(uploadURL)), HttpWebRequest)
            wr.Method = "POST"
            wr.Referer = "https://connect.garmin.com/modern/import-data"
            wr.Headers.Add("nk", "NT")
            ' A fresh GUID string serves as the multipart boundary, so each upload gets a
            ' different separator.
            Dim sBoundary As String = Guid.NewGuid.ToString
            wr.ContentType = "multipart/form-data; boundary=" & sBoundary
            wr.CookieContainer = cookieCon
            wr.KeepAlive = True
            ' The StreamWriter buffers text, so Flush must run before writing raw bytes straight
            ' to MS. Otherwise the text and bytes land in MS in the wrong order.
            Dim MS As New MemoryStream
            Dim data As New StreamWriter(MS)
            data.Write("--" & sBoundary & vbCrLf)
            data.Write(String.Format("Content-Disposition: form-data; name=""data""; filename=""{0}""{1}", Uploadfile, vbCrLf))
            data.Write("Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
            data.Flush()

            data.Write(vbCrLf)
            data.Write(String.Format("--{0}--{1}", sBoundary, vbCrLf))

            MS.Write(byteUploadFile, 0, byteUploadFile.Length)
            data.Flush()
            ' MemoryStream.WriteTo copies the whole buffer regardless of Position, so
            ' ContentLength equals MS.Length, the exact byte count sent.
            wr.ContentLength = MS.Length
            Using requestStream As Stream = wr.GetRequestStream
                MS.WriteTo(requestStream)
            End Using
            MS.Close()
            Dim response2 As HttpWebResponse = CType(wr.GetResponse(), HttpWebResponse)
            Dim enc As Encoding = Encoding.GetEncoding(1252)
            Dim sr As StreamReader = New StreamReader(response2.GetResponseStream(), enc)
            Dim sResponse As String = sr.ReadToEnd
            ' The check is on lowercased text, so any casing of "duplicate activity" matches. Any
            ' other reply body counts as success.
            If sResponse.ToLower.Contains("duplicate activity") Then
                ret = cnGC_AktivitaetBereitsVorhanden
            End If
        Catch ex As WebException
            ret = cnVerbindungsfehler
        Catch ex As Exception
            ret = cnSonstigerFehler
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Sends one GET to the profile logout URL, built from the URL-encoded user name and sCID. The
    ''' reply body is read and ignored, and any exception returns cnLogoutFehler.
    ''' </summary>
    Function GarminLogout() As Integer
        Dim ret As Integer = 0
        Dim sUrl As String = String.Format("http://connect.garmin.com/modern/profile/profile.faces?displayName={0}&actionMethod=page%2Fprofile%2Fprofile.xhtml%3Aidentity.logout&cid={1}", HttpUtility.UrlEncode(Username), sCID)
        Try
            Dim wrx As HttpWebRequest = CType(WebRequest.Create(ServiceUrl(sUrl)), HttpWebRequest)
            wrx.Method = "GET"
            wrx.CookieContainer = cookieCon
            Dim responsex As HttpWebResponse = CType(wrx.GetResponse(), HttpWebResponse)
            Dim srx As StreamReader = New StreamReader(responsex.GetResponseStream())
            Dim resultx As String = srx.ReadToEnd
        Catch ex As Exception
            ret = cnLogoutFehler
        End Try
        Return ret
    End Function

End Class
