''' <summary>
''' Exercises the profile reader and writer, the process launcher and AppPath. Each test gets a
''' fresh random temp path from NewPath, which ProcessTests also borrows, so test files are unlikely
''' to collide. Profile tests seed files directly and check the raw lines afterwards.
''' </summary>
Public Class ProfileTests
    Friend Shared Function NewPath() As String
        Return Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    End Function

    <Fact>
    Public Sub WritingToAMissingFileCreatesItAndTheValueReadsBackInAnyLetterCase()
        Dim file = NewPath()
        WriteProfileString(file, "Port", "8080")
        Assert.True(System.IO.File.Exists(file))
        Assert.Equal("8080", ReadProfileString(file, "pORT"))
    End Sub

    <Fact>
    Public Sub WritingAKeyThatIsThereReplacesEveryLineHoldingItAndKeepsTheOthers()
        Dim file = NewPath()
        ' The key appears twice, in different letter cases. Both lines become Port=3, so matching
        ' ignores case and the written key takes the caller's spelling.
        System.IO.File.WriteAllText(file, "Name=a" & vbCrLf & "port=1" & vbCrLf & "Other=b" & vbCrLf & "PORT=2" & vbCrLf)
        WriteProfileString(file, "Port", "3")
        Assert.Equal({"Name=a", "Port=3", "Other=b", "Port=3"}, System.IO.File.ReadAllLines(file))
    End Sub

    <Fact>
    Public Sub ANewKeyIsAddedAtTheEnd()
        Dim file = NewPath()
        System.IO.File.WriteAllText(file, "Name=a" & vbCrLf)
        WriteProfileString(file, "Port", "3")
        Assert.Equal({"Name=a", "Port=3"}, System.IO.File.ReadAllLines(file))
    End Sub

    <Fact>
    Public Sub AMissingFileAndAMissingKeyBothReadEmpty()
        Dim file = NewPath()
        Assert.Equal("", ReadProfileString(file, "Port"))
        System.IO.File.WriteAllText(file, "Name=a" & vbCrLf)
        Assert.Equal("", ReadProfileString(file, "Port"))
    End Sub

    <Fact>
    Public Sub AFileHeldOpenByAnotherWriterReadsEmptyAndIsReportedAsNotWritten()
        Dim file = NewPath()
        ' FileShare.None holds the file exclusively, so both calls fail to open it. Running them
        ' as tasks with a 5-second wait turns a blocking call into a test failure instead of a
        ' hang.
        Using writer As New FileStream(file, FileMode.Create, FileAccess.Write, FileShare.None)
            Dim read = System.Threading.Tasks.Task.Run(Function() ReadProfileString(file, "Port"))
            Dim write = System.Threading.Tasks.Task.Run(Function() WriteProfileString(file, "Port", "3"))
            Assert.True(read.Wait(5000) AndAlso write.Wait(5000))
            Assert.Equal("", read.Result)
            Assert.False(write.Result)
        End Using
    End Sub
End Class

Public Class ProcessTests
    <Fact>
    Public Sub StartProcessRunsTheProgramWithItsCommandLineOrReturnsZero()
        Dim file = ProfileTests.NewPath()
        Dim handle = StartProcess("touch", file)
        Assert.NotEqual(0, handle)
        ' Waiting on the returned value shows it is a real process handle. The wait also lets
        ' touch finish before the file is checked.
        Assert.Equal(WAIT_OBJECT_0, WaitForSingleObject(New IntPtr(handle), 5000))
        Assert.True(System.IO.File.Exists(file))
        Assert.Equal(0, StartProcess("/no/such/program", file))
        Assert.Equal(&HFFFFFFFF, INFINITE)
    End Sub
End Class

Public Class AppPathTests
    <Fact>
    Public Sub AppPathIsTheFolderOfTheLoadedLibrary()
        ' The expected path ends with a backslash after the folder.
        Assert.Equal(Path.GetDirectoryName(GetType(modMain).Assembly.Location) & "\", AppPath())
    End Sub
End Class
