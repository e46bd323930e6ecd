Imports System.Data
Imports System.IO
Imports Xunit

' Runs against the stand-ins that stubs/start.sh starts.
<Collection("Example")>
Public Class ExternalTests

    Private ReadOnly example As String = Path.Combine(ExampleProgram.TestFolder, "Example.exe")
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test has its own page file; curl, run as
    ''' BROWSER, writes the opened address's response there, so the file's absence shows that no
    ''' address was opened.
    ''' </summary>
    Private ReadOnly page As String = Path.Combine(Path.GetTempPath(), "page-" & Guid.NewGuid().ToString("N") & ".html")

    Private Function Run(ByVal arguments As String, Optional ByVal registry As String = Nothing) As String
        Return ExampleProgram.Run(example, arguments, page, registry)
    End Function

    ' The page that the opened address got from the web site stand-in.
    Private Function Opened() As String
        ' Waits until the file exists and holds at least one byte, and fails the test if that has
        ' not happened within WaitFor's minute.
        Assert.True(ExampleProgram.WaitFor(Function() File.Exists(page) AndAlso New FileInfo(page).Length > 0))
        Return File.ReadAllText(page)
    End Function

    <Fact>
    Public Sub WebCheckComparesWithTheLatestVersion()
        ' Only application 1 is expected to print True; for an id the data file lacks, such as 99,
        ' RpcResponse sends the column but no row, and that too must give False.
        Assert.Equal("True", Run("web-check 1 silent"))
        Assert.Equal("False", Run("web-check 2 silent"))
        Assert.Equal("False", Run("web-check 99 silent"))
        ' curl would have written the page file had any of the three silent checks opened an
        ' address.
        Assert.False(File.Exists(page))

        ' The database login is the program's setting (Example.exe.config): without it, no check.
        Dim bare As String = ExampleProgram.CopyProgram(Path.Combine(Path.GetTempPath(), "bare-" & Guid.NewGuid().ToString("N")))
        ' Called directly rather than through Run, so the copy also runs with no BROWSER set.
        Assert.Equal("False", ExampleProgram.Run(bare, "web-check 1 silent"))
    End Sub

    <Fact>
    Public Sub WebUpdateOpensTheDatabasesDownloadsPage()
        Assert.Equal("True", Run("web-update 1 silent"))
        Assert.Contains("/products/softwaredownloads/example-2.0.0.0.aspx", Opened())
    End Sub

    <Fact>
    Public Sub DownloadsOpensThePageOfTheApplicationAndVersion()
        Assert.Equal("True", Run("downloads 1"))
        ' The & between appid and version comes back as &amp; because ServeWeb HTML-encodes the
        ' path it echoes.
        Assert.Contains("/products/softwaredownloads/downloads.aspx?appid=1&amp;version=1.0.0.0", Opened())
    End Sub

    <Fact>
    Public Sub WebCheckWithoutMdacOpensTheDownloadsPage()
        ' An empty folder as MONO_REGISTRY_PATH leaves the program without the DataAccess key that
        ' GetRegKeyValueReadsLocalMachine reads from stubs/registry.
        Dim registry As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "registry-" & Guid.NewGuid().ToString("N"))).FullName
        Assert.Equal("False", Run("web-check 1 silent", registry))
        Assert.Contains("downloads.aspx?appid=1&amp;version=1.0.0.0", Opened())
    End Sub

    <Fact>
    Public Sub SqlServerRunsStoredProcedures()
        Const connection As String = "Data Source=db.example;Initial Catalog=db3275;User ID=test;Password=test"
        Const procedure As String = "DeSoft_spGetApplicationLatestVersion"
        Assert.Equal("2.0.0.0", Database.SqlServer.GetDataValueSP(connection, procedure, Database.SqlServer.CreateParam("@ApplicationID", DbType.Int32, 4, 1, ParameterDirection.Input)))
        Assert.Null(Database.SqlServer.GetDataValueSP(connection, procedure, Database.SqlServer.CreateParam("@ApplicationID", DbType.Int32, 4, 99, ParameterDirection.Input)))
        Assert.Throws(Of SqlClient.SqlException)(Function() Database.SqlServer.GetDataTableSP(connection, "DeSoft_spNoSuchProcedure", Database.SqlServer.CreateParam("@ApplicationID", DbType.Int32, 4, 1, ParameterDirection.Input)))
    End Sub

End Class
