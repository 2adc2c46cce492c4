Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Runs fileupload.exe as its caller does: a process with arguments, in a folder of its own
''' that holds the exe, its log and its files.
''' </summary>
Public Module Runner

    Public Function NewExeFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "fileupload-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        For Each sFile In {"fileupload.exe", "Newtonsoft.Json.dll"}
            File.Copy(Path.Combine(AppContext.BaseDirectory, sFile), Path.Combine(folder, sFile))
        Next
        Return folder
    End Function

    ''' <summary>
    ''' Runs mono fileupload.exe ARGS in the folder. With boxTitle, the message box of that title
    ''' must show; it is closed as a user would. Returns the exit code that the log records; the
    ''' process's own exit code is that code modulo 256, as on every Unix.
    ''' </summary>
    Public Function Run(folder As String, args As String, Optional boxTitle As String = Nothing) As Integer
        Dim info As New ProcessStartInfo("mono", "fileupload.exe " & args)
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return RunProcess(folder, info, boxTitle)
    End Function

    ''' <summary>
    ''' Runs the exe of the folder through the start script stubs/run, against the stand-ins of
    ''' the services; answer is the user's answer on a sign-in page (BROWSER_ANSWER).
    ''' </summary>
    Public Function RunWithStandIns(folder As String, args As String, Optional answer As String = "allow", Optional boxTitle As String = Nothing) As Integer
        Dim sRoot As String = AppContext.BaseDirectory
        Do Until File.Exists(Path.Combine(sRoot, "stubs", "run"))
            sRoot = Path.GetDirectoryName(sRoot.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Dim info As New ProcessStartInfo("bash", Path.Combine(sRoot, "stubs", "run") & " " & args)
        info.EnvironmentVariables("FILEUPLOAD_DIR") = folder
        info.EnvironmentVariables("BROWSER_ANSWER") = answer
        Return RunProcess(folder, info, boxTitle)
    End Function

    Private Function RunProcess(folder As String, info As ProcessStartInfo, boxTitle As String) As Integer
        info.WorkingDirectory = folder
        info.UseShellExecute = False
        Using proc As Process = Process.Start(info)
            Dim bBoxShown As Boolean = False
            Do Until proc.WaitForExit(500)
                If boxTitle IsNot Nothing AndAlso Xdotool("search --name " & boxTitle) <> "" Then
                    bBoxShown = True
                    Xdotool("search --name " & boxTitle & " key --window %1 Return")
                End If
            Loop
            If boxTitle IsNot Nothing Then Assert.True(bBoxShown, "no box titled " & boxTitle)
            Dim matches As MatchCollection = Regex.Matches(Log(folder), "ExitCode: (\d+)")
            Dim iExitCode As Integer = CInt(matches(matches.Count - 1).Groups(1).Value)
            Assert.Equal(iExitCode Mod 256, proc.ExitCode)
            Return iExitCode
        End Using
    End Function

    Private Function Xdotool(args As String) As String
        Using proc As Process = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
            Dim sOut As String = proc.StandardOutput.ReadToEnd
            proc.WaitForExit()
            Return sOut.Trim
        End Using
    End Function

    Public Function Log(folder As String) As String
        Return File.ReadAllText(Path.Combine(folder, "fileupload.log"))
    End Function

    ''' <summary>
    ''' A start time of its own for each activity a test makes, so that the stand-in, which keeps
    ''' what every run uploaded, tells them apart.
    ''' </summary>
    Public Function NewStartTime() As Date
        Return New Date(2000, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddMinutes(New Random(Guid.NewGuid.GetHashCode).Next(0, 10000000))
    End Function

    Public Function UnixSeconds(d As Date) As Long
        Return CLng((d - New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds)
    End Function

    ''' <summary>
    ''' Writes a TCX ride of the given trackpoints, one every 5 seconds from start.
    ''' </summary>
    Public Sub WriteTcx(fileName As String, start As Date, points As Integer)
        Dim sPoints As String = ""
        For i As Integer = 0 To points - 1
            sPoints &= String.Format("<Trackpoint><Time>{0:yyyy-MM-ddTHH:mm:ssZ}</Time><Position><LatitudeDegrees>48.{1}</LatitudeDegrees><LongitudeDegrees>11.5</LongitudeDegrees></Position>" &
                                     "<AltitudeMeters>500</AltitudeMeters><DistanceMeters>{2}</DistanceMeters><HeartRateBpm><Value>{3}</Value></HeartRateBpm><Cadence>80</Cadence></Trackpoint>",
                                     start.AddSeconds(5 * i), i, 10 * i, 120 + i)
        Next
        File.WriteAllText(fileName, String.Format("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf &
            "<TrainingCenterDatabase xmlns=""http://www.garmin.com/xmlschemas/TrainingCenterDatabase/v2""><Activities><Activity Sport=""Biking""><Id>{0:yyyy-MM-ddTHH:mm:ssZ}</Id>" & vbLf &
            "<Lap StartTime=""{0:yyyy-MM-ddTHH:mm:ssZ}""><DistanceMeters>{1}</DistanceMeters><Track>{2}</Track></Lap></Activity></Activities></TrainingCenterDatabase>", start, 10 * (points - 1), sPoints))
    End Sub

End Module
