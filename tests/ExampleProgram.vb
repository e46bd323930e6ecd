Imports System.Diagnostics
Imports System.IO

' Runs the example program as a child process, where it is the entry assembly that Internal and
' External need, and gives back the first line it prints.
<Xunit.CollectionDefinition("Example")>
Public Class ExampleProgram

    Public Shared ReadOnly TestFolder As String = AppDomain.CurrentDomain.BaseDirectory
    Public Shared ReadOnly RepositoryFolder As String = Path.GetFullPath(Path.Combine(TestFolder, "../../../.."))

    ' page: where the address that the program opens is fetched to (through xdg-open's BROWSER);
    ' registry: the folder of Mono's registry for the program.
    Public Shared Function Run(ByVal exe As String, ByVal arguments As String, Optional ByVal page As String = Nothing, Optional ByVal registry As String = Nothing) As String
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & arguments)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        If page IsNot Nothing Then info.EnvironmentVariables("BROWSER") = "curl -s -o " & page
        If registry IsNot Nothing Then info.EnvironmentVariables("MONO_REGISTRY_PATH") = registry
        Using p As Process = Process.Start(info)
            Dim line As String = p.StandardOutput.ReadLine()
            If Not p.WaitForExit(60000) Then p.Kill()
            Return line
        End Using
    End Function

    ' Copies the example and the library, without Example.exe.config, into a new folder and gives
    ' the copied program's path.
    Public Shared Function CopyProgram(ByVal folder As String) As String
        Directory.CreateDirectory(folder)
        For Each file As String In {"Example.exe", "SoldalinDeploymentAutoUpdater.dll"}
            IO.File.Copy(Path.Combine(TestFolder, file), Path.Combine(folder, file))
        Next
        Return Path.Combine(folder, "Example.exe")
    End Function

    ' Polls a condition for at most a minute.
    Public Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim waited As Stopwatch = Stopwatch.StartNew()
        Do Until condition()
            If waited.Elapsed.TotalSeconds > 60 Then Return False
            Threading.Thread.Sleep(200)
        Loop
        Return True
    End Function

End Class
