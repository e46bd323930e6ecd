Imports System.IO
Imports Xunit

Public Class HelpersTests

    <Theory>
    <InlineData("1.2.0.0", "1.1.9.9", 1)>    ' the first part that differs decides
    <InlineData("1.0", "1.0.0.0", 0)>        ' missing parts count as 0
    <InlineData("1..1", "1.0.1", 0)>         ' empty parts count as 0
    <InlineData("1.9", "1.10", -1)>          ' parts compare as numbers, not text
    Public Sub CompareProductVersionsFollowsTheVersionRules(v1 As String, v2 As String, expected As Integer)
        ' Only the sign is checked, in both argument orders, so the comparison must be
        ' antisymmetric but may return any magnitude.
        Assert.Equal(expected, Math.Sign(Helpers.CompareProductVersions(v1, v2)))
        Assert.Equal(-expected, Math.Sign(Helpers.CompareProductVersions(v2, v1)))
    End Sub

    <Fact>
    Public Sub GetFileContentsReadsADatFile()
        Dim path As String = System.IO.Path.GetTempFileName()
        Try
            ' The assertions below show that line breaks and tabs are dropped before the text is
            ' split on the separator, and that the empty entry after the last separator is left
            ' out; without a separator the whole text comes back as one item.
            File.WriteAllText(path, "Example.exe?" & vbCrLf & "Soldalin" & vbTab & "Deployment.dll?" & vbLf)
            Assert.Equal({"Example.exe", "SoldalinDeployment.dll"}, Helpers.GetFileContents(path, "?"))
            Assert.Equal({"Example.exe?SoldalinDeployment.dll"}, Helpers.GetFileContents(path))

            File.WriteAllText(path, "")
            ' An empty file gives Nothing, not an empty array.
            Assert.Null(Helpers.GetFileContents(path, "?"))
        Finally
            File.Delete(path)
        End Try
    End Sub

    ' MONO_REGISTRY_PATH points at stubs/registry (stubs/start.sh).
    <Fact>
    Public Sub GetRegKeyValueReadsLocalMachine()
        Assert.Equal("2.81.1117.0", Helpers.GetRegKeyValue("SOFTWARE\Microsoft\DataAccess", "FullInstallVer"))
        ' A missing key gives an empty string rather than Nothing or an exception.
        Assert.Equal("", Helpers.GetRegKeyValue("SOFTWARE\Microsoft\NoSuchKey", "FullInstallVer"))
    End Sub

End Class
