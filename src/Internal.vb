''' <summary>
''' Keeps a program in step with a copy published in a shared folder. It compares its own version
''' with the server copy's executable and, when they differ, copies an updater executable next to
''' the program and starts it with a pipe-separated argument line. CreateAutoUpdaterParams derives
''' every client and server path once into an AutoUpdaterParams value. Update then runs
''' UpdateExists, DirectoriesExist, FilesExist and RunAutoUpdater in that order and stops at the
''' first False. When the process command line carries the marker key, the same entry points instead
''' end the updater process and delete its local copy. A params value with MyAppName Nothing signals
''' a failed setup to every public method.
''' </summary>
Public NotInheritable Class Internal
#Region "Update"
    '**************************************************************************************************************
    'Load application, look for update. 
    'If current version is not the latest version then launch AutoUpdater.exe with relevant parameters.
    'If current version is the latest version then continue execution and load application.
    'AutoUpdater.exe will check for latest version and update application if necessary and then launch application 
    '   with the LaunchApplication parameter set to TRUE and the CallingApplication parameter set to EMPTY meaning that
    '   AutoUpdater.exe is launching the application and control should return to AutoUpdater.exe.
    'It do this by executing Update().
    'Once launched from AutoUpdater.exe and LaunchApplication is set to TRUE, execution of the application should
    '   return immediately whereby executing Update() again but this time, AutoUpdater.exe is SHELLED again 
    '   with LaunchApplication parameter set to FALSE meaning that AutoUpdater.exe should not launch the application
    '   but instead delete itself from the client system by calling ProductCleanup().
    '**************************************************************************************************************
    Public Shared Function Update(Optional ByVal AutoUpdaterDirectory As String = "\\updates.example\AutoUpdaterSharepoint", _
                                  Optional ByVal ApplicationDirectory As String = "", _
                                  Optional ByRef CommandLine As String = "", _
                                  Optional ByVal ApplicationIsLaunching As Boolean = False, _
                                  Optional ByVal SilentCheck As Boolean = False, _
                                  Optional ByVal SilentUpdate As Boolean = False) As Boolean

        Update = True

        '********************************************************************************
        'Initialize the AutoUpdater parameters
        '********************************************************************************

        Dim params As AutoUpdaterParams = CreateAutoUpdaterParams(AutoUpdaterDirectory, ApplicationDirectory, CommandLine, ApplicationIsLaunching, SilentCheck, SilentUpdate)
        If IsNothing(params.MyAppName) Then Return False

        '********************************************************************************
        'If the calling application is the AutoUpdater then carry out final cleanup only
        '********************************************************************************
        If CalledByAutoUpdater(params) Then
            ' In the cleanup run the updater's local copy is deleted only when Helpers.KillProcess
            ' reports success; a False result leaves the file in place without an error box, and a
            ' delete error is shown but does not stop the success message.
            Try
                If Helpers.KillProcess(params.AuAppName) Then IO.File.Delete(params.AuAppPathClient)
            Catch ex As Exception
                MessageBox.Show("Error occurred while attempting to delete AutoUpdater.exe: " & _
                                ex.Message, _
                                params.AuAppTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            If Not params.SilentUpdate Then MessageBox.Show(params.MyAppName & " was updated successfully.", params.MyAppTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Returns False after cleanup, so True from Update means only that an updater process
            ' was just started.
            Return False
        End If

        '********************************************************************************
        'Otherwise carry out all other tasks
        '********************************************************************************
        Try
            ' The order matters: FilesExist reads AuDatPath inside the server folder that
            ' DirectoriesExist checks first, and RunAutoUpdater needs that dat file to build its
            ' argument line.
            If Not UpdateExists(params) Then Return False
            If Not DirectoriesExist(params) Then Return False
            If Not FilesExist(params) Then Return False
            If Not RunAutoUpdater(params) Then Return False
        Catch ex As Exception
            ' Any exception escaping a step counts as no updater started.
            Return False
        End Try

        Return True
    End Function

    Public Shared Function CheckForUpdate(Optional ByVal AutoUpdaterDirectory As String = "\\updates.example\AutoUpdaterSharepoint", _
                                          Optional ByVal ApplicationDirectory As String = "", _
                                          Optional ByVal SilentCheck As Boolean = False) As Boolean

        ' ApplicationIsLaunching False and SilentUpdate True only fill the structure; UpdateExists
        ' reads neither, though the server executable's version is still read while the params are
        ' built.
        Dim params As AutoUpdaterParams = CreateAutoUpdaterParams(AutoUpdaterDirectory, ApplicationDirectory, "", False, SilentCheck, True)
        If IsNothing(params.MyAppName) Then Return False

        Return UpdateExists(params)
    End Function

    Public Shared Function DoCleanupAfterUpdate(Optional ByRef CommandLine As String = "", _
                                      Optional ByVal SilentUpdate As Boolean = False) As Boolean

        ' Empty directories still yield a full params value because a blank ApplicationDirectory
        ' becomes the assembly name. The cleanup reads only AuAppName, AuAppPathClient, the titles
        ' and SilentUpdate. MyAppIsLaunching True makes CalledByAutoUpdater search the live
        ' command line.
        Dim params As AutoUpdaterParams = CreateAutoUpdaterParams("", "", CommandLine, True, True, SilentUpdate)
        If IsNothing(params.MyAppName) Then Return False

        Return DoCleanupAfterUpdate(params)
    End Function

#Region "Helper functions"
    ''' <summary>
    ''' Unlike the cleanup branch in Update, a delete error here returns False; when the process was
    ''' not started with the marker key nothing happens and True is returned.
    ''' </summary>
    Private Shared Function DoCleanupAfterUpdate(ByVal params As AutoUpdaterParams) As Boolean

        '********************************************************************************
        'If the calling application is the AutoUpdater then carry out final cleanup only
        '********************************************************************************
        If CalledByAutoUpdater(params) Then
            Try
                If Helpers.KillProcess(params.AuAppName) Then IO.File.Delete(params.AuAppPathClient)
            Catch ex As Exception
                MessageBox.Show("Error occurred while attempting to delete AutoUpdater.exe: " & _
                                ex.Message, _
                                params.AuAppTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try
            If Not params.SilentUpdate Then MessageBox.Show(params.MyAppName & " was updated successfully.", params.MyAppTitle, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        Return True
    End Function
    Private Shared Function CreateAutoUpdaterParams(ByVal AutoUpdaterDirectory As String, _
                                                    ByVal ApplicationDirectory As String, _
                                                    ByRef CommandLine As String, _
                                                    ByVal ApplicationIsLaunching As Boolean, _
                                                    ByVal SilentCheck As Boolean, _
                                                    ByVal SilentUpdate As Boolean) As AutoUpdaterParams
        Dim params As New AutoUpdaterParams()

        Try
            '###########################################################################################################
            'Format the command line and directory names for consistency
            CommandLine = Replace(Command(), AutoUpdaterData.Key, "", , , vbBinaryCompare)
            AutoUpdaterDirectory = Helpers.AddDirectorySlash(AutoUpdaterDirectory)
            ' A blank or whitespace-only ApplicationDirectory falls back to the entry assembly's
            ' name, so by default each program has its own subfolder under the updater directory.
            If Trim(ApplicationDirectory) = "" Then ApplicationDirectory = System.Reflection.Assembly.GetEntryAssembly.GetName.Name

            '###########################################################################################################
            'Initialize SHARED variables
            '###########################################################################################################
            params.MyCommandLine = Command()
            params.MyAppName = System.Reflection.Assembly.GetEntryAssembly.GetName.Name
            params.MyAppTitle = params.MyAppName & " [Soldalin Electronics Ltd.]"
            params.MyAppDirectoryClient = Application.StartupPath & "\"
            ' For an entry assembly named Foo and a blank ApplicationDirectory, the server folder
            ' is Helpers.AddDirectorySlash applied to the updater directory followed by Foo, and
            ' MyAppPathServer appends Foo.exe to that folder.
            params.MyAppDirectoryServer = Helpers.AddDirectorySlash(AutoUpdaterDirectory & ApplicationDirectory)
            params.MyAppFile = params.MyAppName & ".exe"
            params.MyAppPathClient = params.MyAppDirectoryClient & params.MyAppFile
            params.MyAppPathServer = params.MyAppDirectoryServer & params.MyAppFile

            params.MyAppVersionCurr = Application.ProductVersion
            ' The target version is taken from the server copy of this program's own executable,
            ' not from a database.
            params.MyAppVersionNew = Helpers.GetProductVersion(params.MyAppPathServer)
            params.MyAppIsLaunching = ApplicationIsLaunching

            params.AuDirectory = AutoUpdaterDirectory
            params.AuAppFile = AutoUpdaterData.AssemblyFile
            params.AuAppName = AutoUpdaterData.AssemblyName
            params.AuAppTitle = params.MyAppName & " [Soldalin Electronics Ltd.]"
            params.AuAppPathClient = params.MyAppDirectoryClient & AutoUpdaterData.AssemblyFile
            ' The server copy of the updater sits directly in the updater directory shared by all
            ' programs, while the dat file sits in each program's own server folder and the client
            ' copy goes beside the running program.
            params.AuAppPathServer = AutoUpdaterDirectory & AutoUpdaterData.AssemblyFile
            params.AuDatFile = AutoUpdaterData.DatFile
            params.AuDatPath = params.MyAppDirectoryServer & AutoUpdaterData.DatFile
            params.AuKey = AutoUpdaterData.Key

            params.SilentCheck = SilentCheck
            params.SilentUpdate = SilentUpdate

        Catch ex As Exception
            MessageBox.Show("Error occurred while initializing AutoUpdater parameters: " & _
                            ex.Message, _
                            "AutoUpdater [Soldalin Electronics Ltd.]", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' The default structure has MyAppName Nothing, which every caller checks before doing
            ' anything else.
            Return New AutoUpdaterParams()
        End Try

        Return params
    End Function

    Private Shared Function UpdateExists(ByVal params As AutoUpdaterParams) As Boolean
        Dim ret As Boolean = False

        Try
            If Not IsNothing(params.MyAppVersionNew) Then

                Dim tmp As Integer = Helpers.CompareProductVersions(params.MyAppVersionCurr, params.MyAppVersionNew)

                ' Any non-zero comparison counts, so the server copy replaces the running one
                ' whether its version is higher or lower.
                If Not IsNothing(tmp) AndAlso tmp <> 0 Then ret = True
            End If
            ' This message sits outside the MyAppVersionNew test, so when no server version could
            ' be read the user is told the latest version is in use.
            If Not params.SilentCheck Then
                If ret Then
                    MessageBox.Show("You are not using the latest version.", _
                                    params.MyAppTitle, _
                                    MessageBoxButtons.OK, _
                                    MessageBoxIcon.Information)
                Else
                    MessageBox.Show("You are using the latest version.", _
                                    params.MyAppTitle, _
                                    MessageBoxButtons.OK, _
                                    MessageBoxIcon.Information)
                End If
            End If
        Catch ex As Exception
        End Try

        Return ret
    End Function

    Private Shared Function DirectoriesExist(ByVal params As AutoUpdaterParams) As Boolean
        Try
            ' A missing folder returns False without any message; only an exception from the
            ' existence checks shows an error box.
            If Not IO.Directory.Exists(params.AuDirectory) Then Return False
            If Not IO.Directory.Exists(params.MyAppDirectoryServer) Then Return False
        Catch ex As Exception
            MessageBox.Show("Error occurred while checking if all required directories exist: " & _
                            ex.Message, _
                            params.AuAppTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)

            Return False
        End Try

        Return True
    End Function

    Private Shared Function FilesExist(ByVal params As AutoUpdaterParams) As Boolean
        Try
            ' The updater, its dat file and every file the dat file lists must all exist on the
            ' server before anything is copied to the client.
            If Not IO.File.Exists(params.AuAppPathServer) Then Return False
            If Not IO.File.Exists(params.AuDatPath) Then Return False
            If Not LatestVersionFilesExist(params) Then Return False
        Catch ex As Exception
            MessageBox.Show("Error occurred while checking if all required files exist: " & _
                            ex.Message, _
                            params.MyAppTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)

            Return False
        End Try

        Return True
    End Function

    Private Shared Function LatestVersionFilesExist(ByVal params As AutoUpdaterParams) As Boolean
        Dim ret As Boolean = True

        Try
            Dim FilePath As String = Nothing
            ' Helpers.GetFileContents is called with "?" as its second argument. Each entry is
            ' trimmed and resolved against the program's server folder, and the first missing file
            ' ends the scan with False. A Nothing result gives False, while an empty list passes.
            Dim AuDatFileData As String() = Helpers.GetFileContents(params.AuDatPath, "?")
            If IsNothing(AuDatFileData) Then Return False
            For Each FilePath In AuDatFileData
                If Not IO.File.Exists(params.MyAppDirectoryServer & Trim(FilePath)) Then
                    ret = False
                    Exit For
                End If
            Next
        Catch ex As Exception
            MessageBox.Show("Error occurred while checking if all application's latest version files exist: " & _
                            ex.Message, _
                            params.AuAppTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

        Return ret
    End Function

    Private Shared Function RunAutoUpdater(ByVal params As AutoUpdaterParams) As Boolean

        If Not params.SilentUpdate Then
            Dim msgResult As DialogResult = Nothing
            Dim msg As String = ""

            msg &= params.MyAppName & " will be updated to version " & params.MyAppVersionNew & "."
            msg &= vbCr & vbCr & "The application needs to be restarted. Any unsaved changes may be lost."
            msg &= vbCr & vbCr & "Do you wish to update and restart the application now?"
            msgResult = MessageBox.Show(msg, params.MyAppTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question)

            ' The prompt names the server version read during setup; answering No returns False
            ' and nothing is copied.
            If msgResult = DialogResult.No Then Return False
        End If

        Try
            If Not IO.File.Exists(params.AuAppPathServer) Then Return False
            ' Overwrites any updater copy left in the program folder by an earlier run; the
            ' existence checks before and after turn a missing source or a failed copy into False
            ' without an error box.
            IO.File.Copy(params.AuAppPathServer, params.AuAppPathClient, True)
            If Not IO.File.Exists(params.AuAppPathClient) Then Return False
        Catch ex As Exception
            MessageBox.Show("Error occurred while attempting to download AutoUpdater.exe: " & _
                            ex.Message, _
                            params.AuAppTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

        Try
            ' The fields are program name, server folder, the first entry of the dat file (read
            ' with an empty second argument), the marker key and the program's own arguments,
            ' joined by pipes, as in Foo|<server folder>|<first entry>|<key>|/x. A Nothing or
            ' empty dat result makes the (0) index throw, which the Catch reports as a launch
            ' error.
            Dim cmd As String = params.MyAppName & "|" & _
                                params.MyAppDirectoryServer & "|" & _
                                Helpers.GetFileContents(params.AuDatPath, "")(0) & "|" & _
                                params.AuKey & "|" & _
                                Command()

            System.Diagnostics.Process.Start(params.AuAppPathClient, cmd)
            ' True means only that Process.Start returned without an exception.
            Return True
        Catch ex As Exception
            MessageBox.Show("Error occurred while attempting to execute AutoUpdater.exe: " & _
                            ex.Message, _
                            params.AuAppTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' MyCommandLine is filled from Command() during setup, so both branches search the same
    ''' process command line; InStr returns 0 when the key is absent.
    ''' </summary>
    Private Shared Function CalledByAutoUpdater(ByVal params As AutoUpdaterParams) As Boolean
        If params.MyAppIsLaunching Then
            Return (InStr(Command(), params.AuKey) > 0)
        Else
            Return (InStr(params.MyCommandLine, params.AuKey) > 0)
        End If
    End Function

    ''' <summary>
    ''' Fixed names used to build every updater path: the updater's file and process names, its dat
    ''' file, and the marker key that RunAutoUpdater passes as an argument and CalledByAutoUpdater
    ''' looks for.
    ''' </summary>
    Private NotInheritable Class AutoUpdaterData
        Public Shared DatFile As String = "AutoUpdater.dat"
        Public Shared AssemblyFile As String = "AutoUpdater.exe"
        Public Shared AssemblyName As String = "AutoUpdater"
        Public Shared Key As String = "&**#@!"
    End Class
    ''' <summary>
    ''' Value type passed ByVal, so each helper works on its own copy. Fields starting My describe
    ''' the program being updated, and fields starting Au hold the updater executable's and dat
    ''' file's names, paths and key, each in client and server forms.
    ''' </summary>
    Private Structure AutoUpdaterParams
        Public Property MyCommandLine() As String
        Public Property MyAppName() As String
        Public Property MyAppTitle() As String
        Public Property MyAppDirectoryClient() As String
        Public Property MyAppDirectoryServer() As String
        Public Property MyAppVersionCurr() As String
        Public Property MyAppVersionNew() As String
        Public Property MyAppFile() As String
        Public Property MyAppPathClient() As String
        Public Property MyAppPathServer() As String
        Public Property MyAppIsLaunching() As Boolean

        Public Property AuDirectory() As String
        Public Property AuAppFile() As String
        Public Property AuAppName() As String
        Public Property AuAppTitle() As String
        Public Property AuAppPathClient() As String
        Public Property AuAppPathServer() As String
        Public Property AuDatFile() As String
        Public Property AuDatPath() As String
        Public Property AuKey() As String
        Public Property SilentCheck() As Boolean
        Public Property SilentUpdate() As Boolean
    End Structure
#End Region
#End Region

End Class
