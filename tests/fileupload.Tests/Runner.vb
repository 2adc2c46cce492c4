Imports System.IO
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
    ''' With boxTitle, the message box of that title must show; it is closed as a user would.
    ''' </summary>
    Public Function Run(folder As String, args As String, Optional boxTitle As String = Nothing) As Integer
        Dim info As New ProcessStartInfo("mono", "fileupload.exe " & args) With {.WorkingDirectory = folder, .UseShellExecute = False}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using proc As Process = Process.Start(info)
            Dim bBoxShown As Boolean = False
            Do Until proc.WaitForExit(500)
                If boxTitle IsNot Nothing AndAlso Xdotool("search --name " & boxTitle) <> "" Then
                    bBoxShown = True
                    Xdotool("search --name " & boxTitle & " key --window %1 Return")
                End If
            Loop
            If boxTitle IsNot Nothing Then Assert.True(bBoxShown, "no box titled " & boxTitle)
            Return proc.ExitCode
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

End Module
