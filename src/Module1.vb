' Runs as a command-line tool that checks its arguments, logs each step to a file beside the
' executable and reports its result only through the process exit code. Main counts the arguments,
' hides the password in the log, checks the calling program's version number and then hands off to
' one of four service functions by a short application code. Each service function builds a client
' object, checks that it holds an access token and then calls its upload or query method. The log
' path set at the start of Main is shared by every function that writes log lines. Further helpers
' register or query URL reservations through netsh, read the installed .NET Framework release from
' the registry, swap a URL's host for a configured address and convert dates to Unix seconds.
Imports Microsoft.Win32

Module Module1

    ''' <summary>
    ''' Exit codes that Main stores in Environment.ExitCode; 0 means success, and the service
    ''' functions return these values for Main to pass on.
    ''' </summary>
    Public Const cnOK As Integer = 0
    Public Const cnUngueltigeAnzahlParameter As Integer = 100
    Public Const cnUngueltigerModus As Integer = 101
    Public Const cnFehlerhafteUploaddatei As Integer = 102
    Public Const cnVersionsinfoNichtErmittelbar As Integer = 103
    Public Const cnFehlerVersionAufrufendesProgr As Integer = 104
    Public Const cnSOAPFehler As Integer = 110
    Public Const cnFalscheLoginDaten As Integer = 111
    Public Const cnStravaNoAccessToken As Integer = 112
    Public Const cnStravaAdminRechteNotwendig As Integer = 113
    Public Const cnStravaAnforderungAccessTokenFehler As Integer = 114
    Public Const cnStravaInitKeinActivityWriteVergeben As Integer = 115
    Public Const cnStravaInitAccessDenied As Integer = 116
    Public Const cnStravaTokenRefreshError As Integer = 117
    Public Const cnStravaNoRefreshToken As Integer = 118
    Public Const cnSonstigerFehler As Integer = 120
    Public Const cnVerbindungsfehler As Integer = 121
    Public Const cnUploaddateiNichtGefunden As Integer = 130
    Public Const cnStravaKeineAktivitaetenGefunden As Integer = 131
    Public Const cnStravaGetActivityByIdFehler As Integer = 132
    Public Const cnStravaGetActivityStreamsFehler As Integer = 133
    Public Const cnTPeaksNoAccessToken As Integer = 142
    Public Const cnTPeaksAdminRechteNotwendig As Integer = 143
    Public Const cnTPeaksAnforderungAccessTokenFehler As Integer = 144
    Public Const cnTPeaksInitKeinActivityWriteVergeben As Integer = 145
    Public Const cnTPeaksInitAccessDenied As Integer = 146
    Public Const cnTPeaksTokenRefreshError As Integer = 147
    Public Const cnTPeaksNoRefreshToken As Integer = 148
    Public Const cnTPeaksTimeout As Integer = 149
    Public Const cnKomootNoAccessToken As Integer = 152
    Public Const cnKomootAdminRechteNotwendig As Integer = 153
    Public Const cnKomootAnforderungAccessTokenFehler As Integer = 154
    Public Const cnKomootInitAccessDenied As Integer = 156
    Public Const cnKomootTokenRefreshError As Integer = 157
    Public Const cnKomootNoRefreshToken As Integer = 158
    Public Const cnKomootBadRequest_400 As Integer = 159
    Public Const cnKomootUnauthorized_401 As Integer = 160
    Public Const cnKomootForbidden_403 As Integer = 161
    Public Const cnTPImportFileForUserFehler As Integer = 200
    Public Const cnGC_AktivitaetBereitsVorhanden As Integer = 301
    Public Const cnLogoutFehler As Integer = 302
    Public Const cnStravaAccessTokenSpeichernFehler As Integer = 303
    Public Const cnTPeaksAccessTokenSpeichernFehler As Integer = 304
    Public Const cnKomootAccessTokenSpeichernFehler As Integer = 305
    Public Const cnFehlerBeiBrowserstart As Integer = 306

    ''' <summary>
    ''' Set once at the start of Main, before anything else writes to it; every log line in this
    ''' module is appended to this file.
    ''' </summary>
    Public sLogdatei As String
    ''' <summary>
    ''' Listener prefixes on localhost; the TrainingPeaks and Komoot prefixes share port 32223 and
    ''' differ only in their path.
    ''' </summary>
    Public Const constHttpListenerURL_strava As String = "http://localhost:32222/token_exchange_st/"
    Public Const constHttpListenerURL_trainingpeaks As String = "http://localhost:32223/token_exchange_tp/"
    Public Const constHttpListenerURL_komoot As String = "http://localhost:32223/token_exchange_km/"

    <STAThread()>
    Sub Main()
        Dim iExitCode As Integer = 0, iVersion As Integer

        ' Each run appends to the same file, so the log grows across runs.
        sLogdatei = My.Application.Info.DirectoryPath & "\fileupload.log"
        My.Computer.FileSystem.WriteAllText(sLogdatei,
                                            Now.ToString & " " & "Start fileupload.exe" & vbNewLine, True)
        My.Computer.FileSystem.WriteAllText(sLogdatei,
                                            Now.ToString & " " & ".NET Framework-Version installed: " & Module1.GetDotNetVersion() & vbNewLine, True)
        '=== Anzahl und Art der Parameter prüfen ===
        Dim ArgArray As String() = Environment.GetCommandLineArgs()
        ' Element 0 of GetCommandLineArgs is the program path, so the real argument count is one
        ' less than the array length.
        Dim iParamCount As Integer = ArgArray.Count - 1
        Dim sParameters As String = ""
        For i As Integer = 1 To iParamCount
            ' With six or more arguments the third one holds the password, so it is written to the
            ' log as *** instead of its value.
            If iParamCount >= 6 And i = 3 Then
                sParameters = sParameters & "***"
            Else
                sParameters = sParameters & ArgArray(i)
            End If

            If i < iParamCount Then
                sParameters = sParameters & ", "
            End If
        Next
        My.Computer.FileSystem.WriteAllText(sLogdatei,
                                            Now.ToString & " " & "Parameter: " & sParameters & vbNewLine, True)
        ' Any count other than 0, 1, 6, 7 or 8 ends the run at once with
        ' cnUngueltigeAnzahlParameter, before the version is even read.
        If iParamCount = 0 Or iParamCount = 1 Or iParamCount = 6 Or iParamCount = 7 Or iParamCount = 8 Then
            ' 0 Parameter: Info über die Version (setup), 1 Parameter: version(aus SFIT IIS)
            ' 6 Parameter: upload-Parameter GC, TP, KM
            ' 7 Parameter: GetActivityStreams-Aufruf
            ' 8 Parameter: upload-Parameter für Strava
        Else
            iExitCode = cnUngueltigeAnzahlParameter
            GoTo ende
        End If

        Try
            ' Only the major part of the assembly version is used, both for the log and as the
            ' exit code of the version query.
            iVersion = My.Application.Info.Version.Major
            My.Computer.FileSystem.WriteAllText(sLogdatei,
                                                Now.ToString & " " & "Version: " & iVersion.ToString & vbNewLine, True)
        Catch ex As Exception
            iExitCode = cnVersionsinfoNichtErmittelbar
        End Try
        If iExitCode = cnVersionsinfoNichtErmittelbar Then
            GoTo ende
        End If

        If iParamCount = 0 Then
            '=== Version anzeigen
            MsgBox("fileupload Version " & iVersion.ToString)
        ElseIf iParamCount = 1 Then
            '=== Version notfalls mit falschem Inhalt -> Transfer des Wertes im exit code
            If ArgArray(1).ToLower = "version" Then
                ' The major version itself becomes the exit code, so a caller asking with the
                ' single argument "version" reads it from the process result; any other single
                ' argument gives cnSonstigerFehler.
                iExitCode = iVersion
            Else
                iExitCode = cnSonstigerFehler
            End If
        ElseIf iParamCount = 6 Or iParamCount = 7 Or iParamCount = 8 Then
            Dim sAppName As String = ArgArray(1)
            Dim sUser As String = ArgArray(2)
            Dim sPassword As String = ArgArray(3)
            Dim sFileName As String = ArgArray(4)
            Dim sVersion As String = ArgArray(5)
            '=== Komma im sVersion durch Punkt ersetzen
            sVersion = sVersion.Replace(",", ".")
            Dim dVersion As Double = 0
            Dim usFormat As New System.Globalization.NumberFormatInfo()
            usFormat.NumberDecimalSeparator = "."
            If Not Double.TryParse(sVersion, System.Globalization.NumberStyles.Float Or System.Globalization.NumberStyles.AllowThousands, usFormat, dVersion) Then
                ' An unparseable version leaves 0, which the check below rejects.
                dVersion = 0
            End If
            Dim sLogin As String = ArgArray(6)
            Dim sDatumVon As String = ""
            Dim sDatumBis As String = ""
            ' Only the exact upper-case "ST" picks up the two date parameters here, while the
            ' Select below accepts any case; with eight arguments for anything else, the seventh
            ' and eighth are ignored.
            If sAppName = "ST" And sFileName.ToLower = "activities" And iParamCount = 8 Then
                '=== 2 weitere Parameter für Strava-Activities
                sDatumVon = ArgArray(7)
                sDatumBis = ArgArray(8)
            End If
            Dim sActivityId As String = ""
            ' The activity id is read only for "ST" with "getactivitystreams" and exactly seven
            ' arguments; otherwise it stays empty.
            If sAppName = "ST" And sFileName.ToLower = "getactivitystreams" And iParamCount = 7 Then
                '=== 1 weiterer Parameter für activityID
                sActivityId = ArgArray(7)
            End If

            ' The comparison is numeric, not part by part: "5.2" gives 5.2 and passes, while
            ' "5.15" gives 5.15 and fails with cnFehlerVersionAufrufendesProgr.
            If dVersion < 5.16 Then
                iExitCode = cnFehlerVersionAufrufendesProgr
            Else
                Select Case sAppName.ToUpper
                    Case "TP"
                        My.Computer.FileSystem.WriteAllText(sLogdatei,
                                Now.ToString & " " & "call function f_TrainingPeaks('" & sUser & "', '***', '" & sFileName & "')" & vbNewLine, True)
                        ' TrainingPeaks gets the sixth argument as its second parameter; user and
                        ' password are not passed on.
                        iExitCode = f_TrainingPeaks(sFileName, sLogin)
                        My.Computer.FileSystem.WriteAllText(sLogdatei,
                                                            Now.ToString & " " & "end function f_TrainingPeaks" & vbNewLine, True)
                    Case "GC"
                        My.Computer.FileSystem.WriteAllText(sLogdatei,
                                                            Now.ToString & " " & "call function f_GarminConnect('" & sUser & "', '***', '" & sFileName & "')" & vbNewLine, True)
                        iExitCode = f_GarminConnect(sUser, sPassword, sFileName)
                        My.Computer.FileSystem.WriteAllText(sLogdatei,
                                                            Now.ToString & " " & "end function f_GarminConnect" & vbNewLine, True)
                    Case "ST"
                        My.Computer.FileSystem.WriteAllText(sLogdatei,
                                                            Now.ToString & " " & "call function f_StravaConnect('" & sUser & "', '***', '" & sFileName & "')" & vbNewLine, True)
                        iExitCode = f_StravaConnect(sFileName, sLogin, sDatumVon, sDatumBis, sActivityId)
                        My.Computer.FileSystem.WriteAllText(sLogdatei,
                                                            Now.ToString & " " & "end function f_StravaConnect" & vbNewLine, True)
                    Case "KM"
                        My.Computer.FileSystem.WriteAllText(sLogdatei,
                                                            Now.ToString & " " & "call function f_Komoot('" & sUser & "', '***', '" & sFileName & "')" & vbNewLine, True)
                        iExitCode = f_Komoot(sFileName)
                        My.Computer.FileSystem.WriteAllText(sLogdatei,
                                                            Now.ToString & " " & "end function f_Komoot" & vbNewLine, True)
                    Case Else
                        ' An unknown application code gives cnUngueltigerModus.
                        iExitCode = cnUngueltigerModus
                End Select
            End If
        End If
' Every path, including the early exits by GoTo, ends here so that the exit code is set and the
' closing log line is written.
ende:
        Environment.ExitCode = iExitCode
        My.Computer.FileSystem.WriteAllText(sLogdatei,
                                            Now.ToString & " " & "End fileupload.exe" & ", ExitCode: " & iExitCode.ToString & vbNewLine & vbNewLine, True)
    End Sub

    Function f_TrainingPeaks(pUploadfile As String, pAktivitaetsName As String) As Integer
        '=== Lesen des Files vom Arbeitsverzeichnis nach Trainingpeaks 
        Dim retval As Integer = 0
        ' retval is handed to the constructor and tested right after it, so any non-zero value it
        ' then holds skips the upload and becomes the result.
        Dim lHttpTPeaks As HttpTPeaks = New HttpTPeaks(pUploadfile, retval)

        If retval = 0 Then
            ' An empty access token means no upload is tried and cnTPeaksNoAccessToken is returned
            ' instead.
            If lHttpTPeaks.AccessToken <> "" Then
                retval = lHttpTPeaks.fileupload(pAktivitaetsName)
            Else
                retval = cnTPeaksNoAccessToken
            End If
        End If

        lHttpTPeaks = Nothing
        f_TrainingPeaks = retval
    End Function

    Function f_GarminConnect(pUsername As String,
                             pPassword As String,
                             pUploadfile As String) As Integer
        '=== Lesen des Files vom Arbeitsverzeichnis nach Garmin connect
        Dim iRetval As Integer = 0
        ' Login, upload and logout run in that order on one client object.
        Dim lHttpGC = New HttpGarmin(pUsername, pPassword, pUploadfile)
        '=== Login
        iRetval = lHttpGC.GarminLogin()
        ' If login fails its code is returned and neither upload nor logout is called.
        If iRetval = 0 Then
            '=== Upload
            iRetval = lHttpGC.GarminUpload()
            '=== Logout
            Dim iRetvalLogout As Integer = lHttpGC.GarminLogout()
            ' An upload error takes precedence; a logout error is reported only when the upload
            ' itself succeeded.
            If iRetval = 0 And iRetvalLogout <> 0 Then
                iRetval = iRetvalLogout
            End If
        End If

        lHttpGC = Nothing
        f_GarminConnect = iRetval
    End Function

    Function f_StravaConnect(pUploadfile As String,
                             pAktivitaetsName As String,
                             pDatumVon As String,
                             pDatumBis As String,
                             pActivityId As String) As Integer
        '=== Lesen des Files vom Arbeitsverzeichnis nach Strava
        Dim iRetval As Integer = 0
        ' As with TrainingPeaks, a non-zero iRetval after construction skips every later call.
        Dim lHttpStrava = New httpStrava(pUploadfile, iRetval)

        If iRetval = 0 Then
            If lHttpStrava.AccessToken <> "" Then
                ' "init" is compared case-sensitively and then makes no further call; "activities"
                ' and "getactivitystreams" are matched in any case, and any other name is taken as
                ' a file to upload.
                If Not pUploadfile = "init" Then
                    If pUploadfile.ToLower = "activities" Then
                        iRetval = lHttpStrava.GetLoggedInAthleteActivities(pDatumVon, pDatumBis)
                    ElseIf pUploadfile.ToLower = "getactivitystreams" Then
                        iRetval = lHttpStrava.GetActivityStreams(pActivityId)
                    Else
                        iRetval = lHttpStrava.fileupload(pAktivitaetsName)
                    End If
                End If
            Else
                iRetval = cnStravaNoAccessToken
            End If
        End If

        ' Only for "init" is the result also shown to the user, since that mode is run
        ' interactively; a missing admin right gets its own message.
        If pUploadfile = "init" Then
            If iRetval = cnStravaAdminRechteNotwendig Then
                MsgBox(" StravaInit failed, please start 'stravainit.exe' as administrator", MsgBoxStyle.Critical, "StravaInit")
            ElseIf iRetval <> 0 Then
                My.Computer.FileSystem.WriteAllText(sLogdatei,
                                                 Now.ToString & " " & " StravaInit failed " & vbNewLine, True)
                MsgBox(" StravaInit failed", MsgBoxStyle.Exclamation, "StravaInit")
            End If
        End If

        lHttpStrava = Nothing
        f_StravaConnect = iRetval
    End Function

    Function f_Komoot(pUploadfile As String) As Integer
        '=== Lesen des Files vom Arbeitsverzeichnis nach Komoot
        Dim iRetval As Integer = 0
        ' Komoot gets only the file name; the constructor status in iRetval is tested before the
        ' token check.
        Dim lHttpKomoot = New HttpKomoot(pUploadfile, iRetval)

        If iRetval = 0 Then
            If lHttpKomoot.AccessToken <> "" Then
                ' Called only when construction succeeded and a token is present.
                iRetval = lHttpKomoot.fileupload()
            Else
                iRetval = cnKomootNoAccessToken
            End If
        End If

        lHttpKomoot = Nothing
        f_Komoot = iRetval
    End Function

    Sub Add_URLACL(ByVal pAddress As String, ByVal pDomain As String, ByVal pUser As String)
        Dim param As String = String.Format("http add urlacl url={0} user={1}\{2}", pAddress, pDomain, pUser)
        ' The runas verb asks Windows for elevation, which requires shell execution; the call then
        ' waits until netsh has finished.
        Dim proc As Process = Process.Start(New ProcessStartInfo("netsh", param) With {.Verb = "runas", .CreateNoWindow = True, .WindowStyle = ProcessWindowStyle.Hidden, .UseShellExecute = True})
        proc.WaitForExit()
    End Sub

    Function IsSetURLACL(ByVal pAddress As String) As Boolean
        Dim ret As Boolean = False
        Try
            Dim proc As New Process
            Dim param As String = String.Format("http show urlacl {0}", pAddress)
            Dim info As New ProcessStartInfo("netsh", param)
            info.Verb = "runas"
            info.CreateNoWindow = True
            info.WindowStyle = ProcessWindowStyle.Hidden
            ' Shell execution is turned off so that netsh's output can be redirected and read.
            info.UseShellExecute = False
            info.RedirectStandardOutput = True
            proc.StartInfo = info
            proc.Start()
            ' The output is read to its end before waiting, so netsh cannot block on a full output
            ' pipe.
            Dim res As String = proc.StandardOutput.ReadToEnd
            ' The reservation counts as present when netsh's listing contains the address text.
            If res.Contains(pAddress) Then ret = True
            proc.WaitForExit()
        Catch ex As Exception
            ' Any failure to run or read netsh is reported as true, so callers treat the
            ' reservation as already set.
            ret = True
        End Try
        Return ret
    End Function

    Function GetDotNetVersion() As String
        Dim lReleaseKey As Long
        Dim strVersion As String = ""

        ' Checking the version using >= enables forward compatibility.
        Try
            ' Reads the 32-bit view of HKLM, where the v4 Full key keeps the installed release
            ' number.
            Dim regkey As RegistryKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryView.Registry32).OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\")
            Using regkey
                ' And evaluates both sides, so without the key the GetValue call throws and the
                ' empty Catch leaves an empty result.
                If Not IsNothing(regkey) And Not IsNothing(regkey.GetValue("Release")) Then
                    lReleaseKey = CLng(regkey.GetValue("Release"))
                    ' Thresholds are tested from highest to lowest and the first match wins:
                    ' 461808 gives "4.7.2", 461815 gives "4.7.2 or later", and 394300 gives
                    ' "4.6.1".
                    If lReleaseKey > 461814 Then
                        strVersion = "4.7.2 or later"
                    ElseIf lReleaseKey >= 461808 Then
                        strVersion = "4.7.2"
                    ElseIf lReleaseKey >= 461308 Then
                        strVersion = "4.7.1"
                    ElseIf lReleaseKey >= 460798 Then
                        strVersion = "4.7"
                    ElseIf lReleaseKey >= 394802 Then
                        strVersion = "4.6.2"
                    ElseIf lReleaseKey >= 394254 Then
                        strVersion = "4.6.1"
                    ElseIf lReleaseKey >= 393295 Then
                        strVersion = "4.6"
                    ElseIf lReleaseKey >= 379893 Then
                        strVersion = "4.5.2"
                    ElseIf lReleaseKey >= 378675 Then
                        strVersion = "4.5.1"
                    ElseIf lReleaseKey >= 378389 Then
                        strVersion = "4.5"
                    Else
                        ' This code should never execute. A non-null release key should mean
                        ' that 4.5 or later is installed.
                        strVersion = "No 4.5 or later version detected"
                    End If

                End If
            End Using
        Catch ex As Exception
        End Try

        ' Empty when the key or its Release value is missing or reading the registry fails.
        Return strVersion

    End Function

    ''' <summary>
    ''' pUrl with its scheme and host replaced by the address that fileupload.exe.config's appSettings
    ''' give under the host's name, path and query kept; without such a key pUrl as it is.
    ''' </summary>
    Public Function ServiceUrl(ByVal pUrl As String) As String
        ' The lookup key is only the host name, without scheme or port; New Uri throws for a
        ' relative or malformed pUrl.
        Dim sAddress As String = Configuration.ConfigurationManager.AppSettings(New Uri(pUrl).Host)
        If String.IsNullOrEmpty(sAddress) Then Return pUrl
        Return sAddress & pUrl.Substring(pUrl.IndexOf("/", pUrl.IndexOf("://") + 3))
    End Function

    Public Function DateTime2Unix(ByVal pDate As Date) As Long
        ' Counts whole seconds from midnight at the start of 1970 to pDate, on pDate's own clock
        ' with no time zone conversion; 1970-01-02 00:00 gives 86400.
        DateTime2Unix = DateDiff("s", "1/1/1970", pDate)
    End Function

End Module
