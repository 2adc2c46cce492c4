Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class MainTests

    <Fact>
    Public Sub VersionIsTheExitCode()
        Dim folder As String = NewExeFolder()
        ' The major version of the copied exe's own assembly, which "version" must return as the
        ' exit code.
        Dim iMajor As Integer = Reflection.AssemblyName.GetAssemblyName(IO.Path.Combine(folder, "fileupload.exe")).Version.Major
        Assert.Equal(iMajor, Run(folder, "version"))
        ' "versions" is one argument that matches no command and gives 120.
        Assert.Equal(120, Run(folder, "versions"))
    End Sub

    <Fact>
    Public Sub NoArgumentsShowsTheVersionBox()
        ' With no arguments a box titled "fileupload" must appear. Run presses Return on it and
        ' fails the test if it never showed.
        Assert.Equal(0, Run(NewExeFolder(), "", "fileupload"))
    End Sub

    <Fact>
    Public Sub WrongArgumentCountGives100()
        Assert.Equal(100, Run(NewExeFolder(), "ST user secret activities"))
    End Sub

    <Fact>
    Public Sub CallerVersionBelow516Gives104()
        Dim folder As String = NewExeFolder()
        ' Both 5.15 and a caller version that is not a number give 104.
        Assert.Equal(104, Run(folder, "GC user secret a.fit 5.15 x"))
        Assert.Equal(104, Run(folder, "GC user secret a.fit five x"))
    End Sub

    <Fact>
    Public Sub UnknownServiceGives101AndTheLogHidesThePassword()
        Dim folder As String = NewExeFolder()
        ' The log keeps every parameter as given, "5,2" included, but writes the password as ***.
        Assert.Equal(101, Run(folder, "XX user secret a.fit 5,2 x"))
        Dim sLog As String = Log(folder)
        Assert.Contains("Start fileupload.exe", sLog)
        Assert.Contains("Parameter: XX, user, ***, a.fit, 5,2, x", sLog)
        Assert.DoesNotContain("secret", sLog)
        Assert.Contains("End fileupload.exe, ExitCode: 101", sLog)
    End Sub

End Class
