Imports System.IO
Imports System.Security.Cryptography
Imports Xunit

''' <summary>
''' TrainingPeaks and Komoot: a browser sign-in on the first run, tokens refreshed from the .cred
''' file on every later run.
''' </summary>
Public Class SignInTests

    Private ReadOnly Folder As String = NewExeFolder()

    Private Function WriteFit(fileName As String) As String
        File.WriteAllBytes(Path.Combine(Folder, fileName), Guid.NewGuid.ToByteArray)
        Return fileName
    End Function

    ''' <summary>
    ''' Copies the folder's .cred file to a new folder, then runs once more in the folder, which
    ''' trades the copy's refresh token for a new one: the service no longer knows the copy's.
    ''' </summary>
    Private Function StaleCopy(credFile As String, args As String, iExpected As Integer) As String
        Dim sStale As String = NewExeFolder()
        File.Copy(Path.Combine(Folder, credFile), Path.Combine(sStale, credFile))
        Assert.Equal(iExpected, RunWithStandIns(Folder, args))
        Return sStale
    End Function

    ''' <summary>
    ''' The folder's .cred file opened as the user's protected data, which only this user can read.
    ''' </summary>
    Private Function Unprotected(credFile As String) As Byte()
        Return ProtectedData.Unprotect(File.ReadAllBytes(Path.Combine(Folder, credFile)), Nothing, DataProtectionScope.CurrentUser)
    End Function

    <Fact>
    Public Sub TrainingPeaksSignsInUploadsThenTheSameFileAgainGives301()
        Dim sArgs As String = "TP user secret " & WriteFit("ride.fit") & " 5.16 Title"
        Assert.Equal(0, RunWithStandIns(Folder, sArgs))
        Assert.NotEmpty(Unprotected("trainingpeaks.cred"))
        Assert.Equal(301, RunWithStandIns(Folder, sArgs))
    End Sub

    <Fact>
    Public Sub TrainingPeaksMissingFileGives130AfterTheSignInAndAnUnknownRefreshToken147()
        Dim sArgs As String = "TP user secret missing.fit 5.16 Title"
        Assert.Equal(130, RunWithStandIns(Folder, sArgs))
        Dim sStale As String = StaleCopy("trainingpeaks.cred", sArgs, 130)
        Assert.Equal(147, RunWithStandIns(sStale, sArgs))
    End Sub

    <Fact>
    Public Sub DeclinedSignInGives146ForTrainingPeaksAnd156ForKomoot()
        Assert.Equal(146, RunWithStandIns(Folder, "TP user secret missing.fit 5.16 Title", "deny"))
        Assert.Equal(156, RunWithStandIns(Folder, "KM user secret missing.fit 5.16 x", "deny"))
        Assert.False(File.Exists(Path.Combine(Folder, "trainingpeaks.cred")))
        Assert.False(File.Exists(Path.Combine(Folder, "komoot.cred")))
    End Sub

    <Fact>
    Public Sub KomootSignsInUploadsThenTheSameFileAgainGives301()
        Dim sArgs As String = "KM user secret " & WriteFit("ride.fit") & " 5.16 x"
        Assert.Equal(0, RunWithStandIns(Folder, sArgs))
        ' A file of the older format, DES with the program's fixed key, is still read, and is
        ' written anew as protected data.
        Dim abText As Byte() = Unprotected("komoot.cred")
        Using des As New DESCryptoServiceProvider With {.Key = Text.Encoding.ASCII.GetBytes("CHANGEME"), .IV = Text.Encoding.ASCII.GetBytes("12345678")}
            File.WriteAllBytes(Path.Combine(Folder, "komoot.cred"), des.CreateEncryptor.TransformFinalBlock(abText, 0, abText.Length))
        End Using
        Assert.Equal(301, RunWithStandIns(Folder, sArgs))
        Assert.NotEmpty(Unprotected("komoot.cred"))
    End Sub

    <Fact>
    Public Sub KomootGpxGives159AndAnUnknownRefreshToken157()
        Dim sArgs As String = "KM user secret " & WriteFit("ride.gpx") & " 5.16 x"
        Assert.Equal(159, RunWithStandIns(Folder, sArgs))
        Dim sStale As String = StaleCopy("komoot.cred", sArgs, 159)
        Assert.Equal(157, RunWithStandIns(sStale, sArgs))
    End Sub

End Class
