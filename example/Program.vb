''' <summary>
''' Calls one job of the library as a program would and prints the Boolean it returns.
''' Usage: Example check|update|cleanup|web-check|web-update|downloads [share or application id] [silent]
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        If args.Length = 0 Then
            Console.WriteLine("Usage: Example check|update|cleanup|web-check|web-update|downloads [share or application id] [silent]")
            Return 2
        End If

        Dim target As String = If(args.Length > 1, args(1), "")
        Dim silent As Boolean = Array.IndexOf(args, "silent") > 0
        ' The library takes the command line ByRef and gives it back without AutoUpdater's key.
        Dim commandLine As String = Command()
        Dim result As Boolean

        Select Case args(0)
            Case "check"
                result = Internal.CheckForUpdate(target, "", silent)
            Case "update"
                result = Internal.Update(target, "", commandLine, True, silent, silent)
            Case "cleanup"
                result = Internal.DoCleanupAfterUpdate(commandLine, silent)
            Case "web-check"
                result = External.CheckForUpdate(CInt(target), silent)
            Case "web-update"
                result = External.Update(CInt(target), silent, silent)
            Case "downloads"
                result = External.NavigateToDownloadsPage(CInt(target))
            Case Else
                Console.WriteLine("Unknown verb: " & args(0))
                Return 2
        End Select

        Console.WriteLine(result)
        Return 0
    End Function

End Module
