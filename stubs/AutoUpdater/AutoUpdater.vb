' Stand-in for AutoUpdater.exe, the updater that Internal.Update copies from the update share into
' the program's folder and starts; the real one is not part of this repository. Its command line is
' "name|server folder|files separated by ?|key|the program's command line". It waits until the
' program called name has exited, copies the files from the server folder into its own folder and
' starts the program again with its command line and the key, so that the program cleans up.
Imports System.Diagnostics
Imports System.IO
Imports System.Threading

Module AutoUpdater

    Function Main() As Integer
        Dim parts() As String = Split(Command(), "|", 5)
        If parts.Length < 5 Then
            Console.WriteLine("Usage: AutoUpdater name|server folder|files|key|command line")
            Return 2
        End If

        Dim name As String = parts(0)
        ' The caller starts it as "<folder>\AutoUpdater.exe".
        Dim folder As String = Path.GetDirectoryName(Replace(Reflection.Assembly.GetEntryAssembly().Location, "\", "/"))

        Dim waited As Stopwatch = Stopwatch.StartNew()
        Do While IsRunning(name) AndAlso waited.Elapsed.TotalSeconds < 30
            Thread.Sleep(200)
        Loop

        For Each file As String In Split(parts(2), "?")
            If Trim(file) <> "" Then IO.File.Copy(Path.Combine(parts(1), Trim(file)), Path.Combine(folder, Trim(file)), True)
        Next

        Process.Start(Path.Combine(folder, name & ".exe"), parts(4) & " " & parts(3))
        Return 0
    End Function

    ' Mono names a managed process after its runtime (mono-sgen), so the program is looked for in
    ' each process's command line: "mono <folder>/name.exe ...".
    Private Function IsRunning(ByVal name As String) As Boolean
        For Each p As Process In Process.GetProcesses()
            Try
                Dim args() As String = Split(File.ReadAllText("/proc/" & p.Id & "/cmdline"), vbNullChar)
                If args.Length > 1 AndAlso Path.GetFileName(args(1)) = name & ".exe" Then Return True
            Catch ex As Exception
            End Try
        Next
        Return False
    End Function

End Module
