Imports System.IO
Imports Xunit

''' <summary>
''' A folder whose fileupload.exe has signed in to the Strava stand-in.
''' </summary>
Public Class StravaSignedIn
    ''' <summary>
    ''' Created once per test class, because xUnit builds a single StravaSignedIn, so every test in
    ''' StravaTests works in this same folder and sees the uploads and csv files the other tests
    ''' left there.
    ''' </summary>
    Public ReadOnly Folder As String = NewExeFolder()

    Public Sub New()
        ' Signing in here means each test starts with strava.cred already in Folder and skips the
        ' browser sign-in.
        Assert.Equal(0, RunWithStandIns(Folder, "ST user secret init 5.16 x"))
    End Sub
End Class

Public Class StravaTests
    Implements IClassFixture(Of StravaSignedIn)

    Private ReadOnly Folder As String

    ''' <summary>
    ''' xUnit passes the shared fixture to each new test instance; only its folder path is kept.
    ''' </summary>
    Public Sub New(signedIn As StravaSignedIn)
        Folder = signedIn.Folder
    End Sub

    <Fact>
    Public Sub InitWritesStravaCred()
        ' A fresh folder is used so the sign-in happens here and not in the shared folder.
        Dim sFolder As String = NewExeFolder()
        Assert.Equal(0, RunWithStandIns(sFolder, "ST user secret init 5.16 x"))
        Assert.True(File.Exists(Path.Combine(sFolder, "strava.cred")))
    End Sub

    <Fact>
    Public Sub DeclinedSignInGives116AndNoUploadPermission115()
        Dim sFolder As String = NewExeFolder()
        ' Both runs use one fresh folder, and the check after them shows that neither declined run
        ' left a strava.cred behind.
        Assert.Equal(116, RunWithStandIns(sFolder, "ST user secret init 5.16 x", "deny", "StravaInit"))
        Assert.Equal(115, RunWithStandIns(sFolder, "ST user secret init 5.16 x", "noupload", "StravaInit"))
        Assert.False(File.Exists(Path.Combine(sFolder, "strava.cred")))
    End Sub

    <Fact>
    Public Sub UploadThenTheSameFileAgainGives301()
        WriteTcx(Path.Combine(Folder, "ride.tcx"), NewStartTime(), 3)
        Assert.Equal(0, RunWithStandIns(Folder, "ST user secret ride.tcx 5.16 Ride"))
        ' Uploading the same file a second time gives 301, and a missing file gives 130 even
        ' though the folder is already signed in.
        Assert.Equal(301, RunWithStandIns(Folder, "ST user secret ride.tcx 5.16 Ride"))
        Assert.Equal(130, RunWithStandIns(Folder, "ST user secret missing.tcx 5.16 Ride"))
    End Sub

    <Fact>
    Public Sub ActivitiesCsvListsTheUploadsInsideTheDates()
        Dim dStart As Date = NewStartTime()
        ' The first 8 hex digits of a new Guid make these names unique, so the rows can be told
        ' apart from other tests' uploads in the shared folder.
        Dim sTag As String = Guid.NewGuid.ToString("N").Substring(0, 8)
        ' 10 and 20 minutes fall inside the one-hour window used below, while 120 falls outside
        ' it.
        For Each iMinutes In {10, 20, 120}
            WriteTcx(Path.Combine(Folder, "ride" & iMinutes & ".tcx"), dStart.AddMinutes(iMinutes), 2)
            Assert.Equal(0, RunWithStandIns(Folder, "ST user secret ride" & iMinutes & ".tcx 5.16 " & sTag & iMinutes))
        Next
        Dim sFrom As String = UnixSeconds(dStart).ToString

        Assert.Equal(0, RunWithStandIns(Folder, "ST user secret activities 5.16 x " & sFrom & " " & UnixSeconds(dStart.AddHours(1))))
        Dim asLines As String() = File.ReadAllLines(Path.Combine(Folder, "activities.csv"))
        Assert.Equal("id" & vbTab & "name" & vbTab & "start_date" & vbTab & "start_date_local" & vbTab & "distance" & vbTab & "sport_type", asLines(0))
        ' Only two rows follow the header, the 20-minute ride before the 10-minute one.
        Assert.Equal({sTag & "20", sTag & "10"}, asLines.Skip(1).Select(Function(l) l.Split(vbTab)(1)))
        Assert.Equal("Ride", asLines(1).Split(vbTab)(5))

        ' "0" leaves the upper bound out.
        Assert.Equal(0, RunWithStandIns(Folder, "ST user secret activities 5.16 x " & sFrom & " 0"))
        Assert.Contains(sTag & "120", File.ReadAllText(Path.Combine(Folder, "activities.csv")))
    End Sub

    <Fact>
    Public Sub StreamsCsvHasARowPerTrackpoint()
        Dim dStart As Date = NewStartTime()
        WriteTcx(Path.Combine(Folder, "streams.tcx"), dStart, 3)
        Assert.Equal(0, RunWithStandIns(Folder, "ST user secret streams.tcx 5.16 Streams"))
        ' A window from one second before dStart to one second after it is meant to catch this
        ' upload, so row 1 holds its id.
        Assert.Equal(0, RunWithStandIns(Folder, "ST user secret activities 5.16 x " & UnixSeconds(dStart) - 1 & " " & UnixSeconds(dStart) + 1))
        Dim sId As String = File.ReadAllLines(Path.Combine(Folder, "activities.csv"))(1).Split(vbTab)(0)

        Assert.Equal(0, RunWithStandIns(Folder, "ST user secret getactivitystreams 5.16 x " & sId))
        Dim asLines As String() = File.ReadAllLines(Path.Combine(Folder, "activity_" & sId & "_streams.csv"))
        ' Five lines: the header, a line with the source, type and title, and one line for each of
        ' the 3 trackpoints.
        Assert.Equal(5, asLines.Length)
        Assert.StartsWith("sekunden" & vbTab & "zeit" & vbTab & "distanz", asLines(0))
        Assert.Equal("strava-streams" & vbTab & "Ride" & vbTab & "Streams", asLines(1))
        ' The last line is the third trackpoint, 10 seconds after the start, and "-" fills the
        ' columns that have no value.
        Assert.Equal({"10", dStart.AddSeconds(10).ToString("yyyy-MM-dd HH:mm:ss"), "20", "48.2", "11.5", "-", "500", "122", "-", "80", "-"}, asLines(4).Split(vbTab))

        ' An id the service does not know gives 132.
        Assert.Equal(132, RunWithStandIns(Folder, "ST user secret getactivitystreams 5.16 x 999999999"))
    End Sub

    <Fact>
    Public Sub UnknownRefreshTokenGives117()
        ' The next run trades the refresh token in the copy for a new one, so the service no
        ' longer knows the copy's.
        Dim sStale As String = NewExeFolder()
        File.Copy(Path.Combine(Folder, "strava.cred"), Path.Combine(sStale, "strava.cred"))
        ' This run must come after the copy is made, so that the copy still holds the token this
        ' run trades away.
        Assert.Equal(130, RunWithStandIns(Folder, "ST user secret missing.tcx 5.16 Ride"))
        Assert.Equal(117, RunWithStandIns(sStale, "ST user secret missing.tcx 5.16 Ride"))
    End Sub

End Class
