' Stand-in for the Windows shell object that Helpers.NavigateToUrl makes with
' CreateObject("WScript.Shell"): there is no COM here, and CreateObject makes the class whose
' ProgId fits from an assembly beside the program. Run opens the command through the system's
' opener, Debian's xdg-open (which honours BROWSER), as the Windows shell opens an address with the
' user's default program. Mono's shell execute does not reach xdg-open for an address, so the opener
' is started by name.
Imports System.Diagnostics
Imports System.Runtime.InteropServices

<ProgId("WScript.Shell")>
Public Class Shell

    Public Function Run(ByVal command As String, Optional ByVal windowStyle As Integer = 1, Optional ByVal waitOnReturn As Boolean = False) As Integer
        Dim info As New ProcessStartInfo("xdg-open", """" & command & """")
        info.UseShellExecute = False
        Using opener As Process = Process.Start(info)
            If Not waitOnReturn Then Return 0
            opener.WaitForExit()
            Return opener.ExitCode
        End Using
    End Function

End Class
