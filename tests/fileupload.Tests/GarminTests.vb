Imports System.IO
Imports System.Net
Imports Xunit

''' <summary>
''' Garmin Connect through its stand-in, which accepts the start script's account
''' runner@example.com / secret.
''' </summary>
Public Class GarminTests

    ''' <summary>
    ''' xUnit builds a new GarminTests instance for each Fact, so each test gets its own folder,
    ''' holding its own copy of fileupload.exe and its own fileupload.log.
    ''' </summary>
    Private ReadOnly Folder As String = NewExeFolder()

    Private Sub WriteFit(fileName As String)
        File.WriteAllBytes(Path.Combine(Folder, fileName), Guid.NewGuid.ToByteArray)
    End Sub

    <Fact>
    Public Sub FitUploadThenTheSameFileAgainGives301()
        WriteFit("ride.fit")
        Assert.Equal(0, RunWithStandIns(Folder, "GC runner@example.com secret ride.fit 5.16 x"))
        Assert.Equal(301, RunWithStandIns(Folder, "GC runner@example.com secret ride.fit 5.16 x"))
    End Sub

    <Fact>
    Public Sub TcxIsUploadedAsItsRootElement()
        ' The Guid in Id makes this root element, and so its hash, unique to this run.
        Dim sRoot As String = "<TrainingCenterDatabase xmlns=""http://www.garmin.com/xmlschemas/TrainingCenterDatabase/v2""><Activities><Activity Sport=""Running""><Id>" &
                              Guid.NewGuid.ToString & "</Id></Activity></Activities></TrainingCenterDatabase>"
        ' The file on disk has an XML declaration and a CRLF plus two spaces between all tags, so
        ' its bytes differ from sRoot. The 301 below holds only if the first run sent exactly
        ' sRoot, with no declaration and no added whitespace.
        File.WriteAllText(Path.Combine(Folder, "run.tcx"), "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & sRoot.Replace("><", ">" & vbCrLf & "  <"))
        Assert.Equal(0, RunWithStandIns(Folder, "GC runner@example.com secret run.tcx 5.16 x"))
        ' The root element alone, sent byte for byte as a FIT file, is what the service already has.
        File.WriteAllText(Path.Combine(Folder, "root.fit"), sRoot)
        Assert.Equal(301, RunWithStandIns(Folder, "GC runner@example.com secret root.fit 5.16 x"))
    End Sub

    <Fact>
    Public Sub SignInWhoseRedirectsEndAtANotFoundPageUploads()
        ' A Garmin Connect of the test's own on port 32244, where the page that the redirect after
        ' the sign-in leads to is not found.
        File.WriteAllText(Path.Combine(Folder, "fileupload.exe.config"), "<configuration><appSettings>" &
            "<add key=""sso.garmin.com"" value=""http://localhost:32244"" /><add key=""connect.garmin.com"" value=""http://localhost:32244"" />" &
            "</appSettings><system.net><connectionManagement><add address=""*"" maxconnection=""8"" /></connectionManagement></system.net></configuration>")
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://localhost:32244/")
        listener.Start()
        Dim bUploaded As Boolean = False
        Dim server As New Threading.Thread(
            Sub()
                Try
                    Do
                        Dim ctx As HttpListenerContext = listener.GetContext()
                        ' The request body is read fully before the response is closed, so closing
                        ' it does not cut off a request still being sent.
                        ctx.Request.InputStream.CopyTo(Stream.Null)
                        ' /modern redirects to /modern/gone, which gives 404. Every other path,
                        ' the sign-in post included, gets an empty 200, so the sign-in succeeds
                        ' whatever the password.
                        If ctx.Request.Url.AbsolutePath = "/modern" Then ctx.Response.Redirect("/modern/gone")
                        If ctx.Request.Url.AbsolutePath = "/modern/gone" Then ctx.Response.StatusCode = 404
                        If ctx.Request.Url.AbsolutePath = "/modern/" Then bUploaded = True
                        ctx.Response.Close()
                    Loop
                Catch ex As Exception
                End Try
            End Sub)
        server.Start()
        WriteFit("ride.fit")
        Try
            ' Run, not RunWithStandIns, because the config sends the exe to this test's server.
            ' The sign-in must still count as done, and the upload still happen, although the
            ' redirect ends at a 404.
            Assert.Equal(0, Run(Folder, "GC runner@example.com secret ride.fit 5.16 x"))
            Assert.True(bUploaded)
        Finally
            ' Closing the listener makes the blocked GetContext throw. The empty Catch turns that
            ' into the end of the server thread, and port 32244 is freed.
            listener.Close()
        End Try
    End Sub

    <Fact>
    Public Sub WrongPasswordGives111AndUploadsNothing()
        WriteFit("ride.fit")
        Assert.Equal(111, RunWithStandIns(Folder, "GC runner@example.com wrong ride.fit 5.16 x"))
        Assert.Equal(0, RunWithStandIns(Folder, "GC runner@example.com secret ride.fit 5.16 x"))
    End Sub

    <Fact>
    Public Sub MissingFileGives130AndAFileNeitherFitNorXml102()
        ' No missing.fit exists in the folder. broken.tcx is XML cut off after two open tags.
        Assert.Equal(130, RunWithStandIns(Folder, "GC runner@example.com secret missing.fit 5.16 x"))
        File.WriteAllText(Path.Combine(Folder, "broken.tcx"), "<TrainingCenterDatabase><Activities>")
        Assert.Equal(102, RunWithStandIns(Folder, "GC runner@example.com secret broken.tcx 5.16 x"))
    End Sub

End Class
