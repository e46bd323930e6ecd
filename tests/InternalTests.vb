Imports System.Diagnostics
Imports System.IO
Imports Xunit

' Builds one update share with Example 2.0.0.0 through stubs/share.sh; each test copies it.
Public Class ShareTemplate
    ''' <summary>
    ''' As a class fixture the template is built once for all InternalTests; each test then copies
    ''' it, so a test that changes its share leaves the other tests' shares alone.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "share-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Dim info As New ProcessStartInfo("bash", "stubs/share.sh " & Folder)
        info.UseShellExecute = False
        info.WorkingDirectory = ExampleProgram.RepositoryFolder
        ' Waits for share.sh to finish, so the folder is complete before any test copies it.
        Process.Start(info).WaitForExit()
    End Sub
End Class

<Collection("Example")>
Public Class InternalTests
    Implements IClassFixture(Of ShareTemplate)

    Private ReadOnly work As String = Path.Combine(Path.GetTempPath(), "internal-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' AutoUpdater.exe sits at the root of the share and the application's files and
    ''' AutoUpdater.dat sit under Example; the program is given this path with a trailing slash.
    ''' </summary>
    Private ReadOnly share As String = Path.Combine(work, "share") & "/"
    Private ReadOnly client As String = Path.Combine(work, "client")
    Private ReadOnly program As String

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own work folder with fresh
    ''' copies of the share and of the program, which starts at version 1.0.0.0.
    ''' </summary>
    Public Sub New(ByVal template As ShareTemplate)
        Copy(template.Folder, share)
        program = ExampleProgram.CopyProgram(client)
    End Sub

    ''' <summary>
    ''' Copies the tree recursively; File.Copy without overwrite would throw on an existing target,
    ''' and that cannot happen in the new work folder.
    ''' </summary>
    Private Shared Sub Copy(ByVal source As String, ByVal target As String)
        Directory.CreateDirectory(target)
        For Each file As String In Directory.GetFiles(source)
            IO.File.Copy(file, Path.Combine(target, Path.GetFileName(file)))
        Next
        For Each folder As String In Directory.GetDirectories(source)
            Copy(folder, Path.Combine(target, Path.GetFileName(folder)))
        Next
    End Sub

    Private Function ClientVersion() As String
        ' Reads the product version of the client's Example.exe, which shows whether an update has
        ' replaced it.
        Return FileVersionInfo.GetVersionInfo(program).ProductVersion
    End Function

    Private Function Run(ByVal arguments As String) As String
        Return ExampleProgram.Run(program, arguments)
    End Function

    <Fact>
    Public Sub UpdateReplacesTheProgramAndCleansUp()
        Assert.Equal("True", Run("update " & share & " silent"))
        ' Update returns before any file is swapped: AutoUpdater waits for the program to exit,
        ' copies the files and restarts it to clean up, so the test polls until the new version is
        ' in place and AutoUpdater.exe is gone again.
        Assert.True(ExampleProgram.WaitFor(Function() ClientVersion() = "2.0.0.0" AndAlso Not File.Exists(Path.Combine(client, "AutoUpdater.exe"))))
    End Sub

    <Fact>
    Public Sub CheckComparesWithTheShare()
        Assert.Equal("True", Run("check " & share & " silent"))
        ' Copying the client's own Example.exe over the share's makes the two versions equal, so
        ' check must then find no update.
        IO.File.Copy(program, Path.Combine(share, "Example", "Example.exe"), True)
        Assert.Equal("False", Run("check " & share & " silent"))
    End Sub

    <Fact>
    Public Sub UpdateRefusesAnIncompleteShare()
        Dim dat As String = Path.Combine(share, "Example", "AutoUpdater.dat")
        ' A file that AutoUpdater.dat lists but the share lacks must make update fail.
        IO.File.AppendAllText(dat, "Missing.dll?")
        Assert.Equal("False", Run("update " & share & " silent"))

        ' The list is valid again, but with AutoUpdater.exe removed from the share's root, update
        ' must still fail.
        IO.File.WriteAllText(dat, "Example.exe?SoldalinDeploymentAutoUpdater.dll?")
        IO.File.Delete(Path.Combine(share, "AutoUpdater.exe"))
        Assert.Equal("False", Run("update " & share & " silent"))

        ' Neither failed update may leave AutoUpdater.exe in the client or change the program's
        ' version.
        Assert.False(File.Exists(Path.Combine(client, "AutoUpdater.exe")))
        Assert.Equal("1.0.0.0", ClientVersion())
    End Sub

    <Fact>
    Public Sub CleanupDeletesAutoUpdater()
        IO.File.Copy(Path.Combine(share, "AutoUpdater.exe"), Path.Combine(client, "AutoUpdater.exe"))
        ' Everything after the verb, including the text after silent, reaches DoCleanupAfterUpdate
        ' as the command line.
        Assert.Equal("True", Run("cleanup silent &**#@!"))
        Assert.False(File.Exists(Path.Combine(client, "AutoUpdater.exe")))
    End Sub

    <Fact>
    Public Sub KillProcessStopsEveryProcessOfThatName()
        ' A copy of /bin/sleep under a fresh random name gives a process that only this test runs,
        ' so stopping every process of that name cannot hit anything else.
        Dim name As String = "kill" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim sleep As String = Path.Combine(work, name)
        IO.File.Copy("/bin/sleep", sleep)
        Dim sleeper As Process = Process.Start(sleep, "60")
        Assert.True(Helpers.KillProcess(name))
        ' KillProcess returning True is not enough: the process must really have ended within ten
        ' seconds.
        Assert.True(sleeper.WaitForExit(10000))
    End Sub

End Class
