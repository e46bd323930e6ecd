''' <summary>
''' Checks a central database for the newest release of the running program and, when a newer one
''' exists, sends the user to a downloads web page instead of installing anything itself. Update and
''' CheckForUpdate first require MdacVersionIsAcceptable. When that fails, they open the downloads
''' page built from the application ID and current version, and return False. Otherwise
''' CreateAutoUpdaterParams gathers the entry assembly's name, its current version and the latest
''' version read through a stored procedure into one AutoUpdaterParams value, which UpdateExists and
''' then RunAutoUpdater read. A params value whose MyAppName is Nothing marks a failed setup, and
''' callers stop there.
''' </summary>
Public NotInheritable Class External
#Region "Update"
    ''' <summary>
    ''' Returns True only when a newer version was found, the prompt was accepted or skipped by
    ''' SilentUpdate, and RunAutoUpdater reported that navigation succeeded; a declined prompt, a
    ''' failed step or an exception returns False.
    ''' </summary>
    Public Shared Function Update(ByVal ApplicationID As Integer, _
                                  Optional ByVal SilentCheck As Boolean = False, _
                                  Optional ByVal SilentUpdate As Boolean = False) As Boolean

        If Not MdacVersionIsAcceptable() Then
            NavigateToDownloadsPage(ApplicationID)
            Return False
        End If

        Dim params As AutoUpdaterParams = CreateAutoUpdaterParams(ApplicationID, SilentCheck, SilentUpdate)
        ' CreateAutoUpdaterParams returns an empty structure on error, so a missing name is the
        ' failure signal.
        If IsNothing(params.MyAppName) Then Return False

        Try
            If Not UpdateExists(params) Then Return False
            If Not RunAutoUpdater(params) Then Return False
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' SilentUpdate is passed as True only to fill the structure; UpdateExists never reads it, so
    ''' the result only says whether the database version is newer, with a message box unless
    ''' SilentCheck is set.
    ''' </summary>
    Public Shared Function CheckForUpdate(ByVal ApplicationID As Integer, _
                                          Optional ByVal SilentCheck As Boolean = False) As Boolean
        If Not MdacVersionIsAcceptable() Then
            NavigateToDownloadsPage(ApplicationID)
            Return False
        End If

        Return UpdateExists(CreateAutoUpdaterParams(ApplicationID, SilentCheck, True))
    End Function

    Public Shared Function NavigateToDownloadsPage(ByVal ApplicationID As Integer) As Boolean
        Dim fullUrl As String
        Dim Version As String = Application.ProductVersion
        fullUrl = "http://www.vendor.example/products/softwaredownloads/downloads.aspx" & "?appid=" & Convert.ToString(ApplicationID) & "&version=" & Version
        Return Helpers.NavigateToUrl(fullUrl)
    End Function

#Region "Helper functions"
    ''' <summary>
    ''' On any exception the user sees an error box and gets a default structure whose string fields
    ''' are Nothing.
    ''' </summary>
    Private Shared Function CreateAutoUpdaterParams(ByVal ApplicationID As Integer, _
                                                    ByVal SilentCheck As Boolean, _
                                                    ByVal SilentUpdate As Boolean) As AutoUpdaterParams
        Dim params As New AutoUpdaterParams

        'Initialize SHARED variables
        Try
            params.MyAppID = ApplicationID
            params.MyAppName = System.Reflection.Assembly.GetEntryAssembly.GetName.Name
            params.MyAppTitle = params.MyAppName & " [Soldalin Electronics Ltd.]"

            params.MyAppVersionCurr = Application.ProductVersion
            ' Nothing here means the lookup failed or found no value; UpdateExists then reports no
            ' update and shows no message.
            params.MyAppVersionNew = GetApplicationLatestVersion(ApplicationID)

            params.SilentCheck = SilentCheck
            params.SilentUpdate = SilentUpdate

        Catch ex As Exception
            MessageBox.Show("Error occurred while initializing AutoUpdater parameters: " & _
                            ex.Message, _
                            "AutoUpdater [Soldalin Electronics Ltd.]", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return New AutoUpdaterParams()
        End Try

        Return params
    End Function

    Private Shared Function UpdateExists(ByVal params As AutoUpdaterParams) As Boolean
        Dim ret As Boolean = False

        ' Any exception, including one from a message box, is swallowed and the value of ret
        ' reached so far is returned.
        Try
            If Not IsNothing(params.MyAppVersionNew) Then

                Dim tmp As Integer = Helpers.CompareProductVersions(params.MyAppVersionCurr, params.MyAppVersionNew)
                ' An update exists only when Helpers.CompareProductVersions(current, new) is
                ' negative; a zero or positive result leaves ret False.
                If Not IsNothing(tmp) AndAlso tmp < 0 Then ret = True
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
            End If
        Catch ex As Exception
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Unless SilentUpdate is set, the user is asked with OK/Cancel, and Cancel returns False
    ''' before any navigation.
    ''' </summary>
    Private Shared Function RunAutoUpdater(ByVal params As AutoUpdaterParams) As Boolean
        If Not params.SilentUpdate Then
            Dim msgResult As DialogResult = Nothing
            Dim msg As String = ""
            Dim msgTitle As String = Helpers.GetMessageBoxTitle

            msg &= "A newer version of this application exists." & vbCr & vbCr
            msg &= "Click OK to go to the Soldalin Electronics software downloads page." & vbCr
            msg &= "Click Cancel to quit."

            msgResult = MessageBox.Show(msg, msgTitle, MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)

            If msgResult = DialogResult.Cancel Then Return False
        End If

        Try
            ' Overload resolution picks the private AutoUpdaterParams version here, so the page
            ' address comes from the database rather than the fixed address.
            Return NavigateToDownloadsPage(params)
        Catch ex As Exception
        End Try
    End Function

    Private Shared Function NavigateToDownloadsPage(ByVal params As AutoUpdaterParams) As Boolean
        Return Helpers.NavigateToUrl(GetApplicationDownloadsPageUrl(params.MyAppID))
    End Function

    Private Shared Function GetApplicationDownloadsPageUrl(ByVal ApplicationID As Integer) As String
        Dim ret As String = Nothing
        Dim data As Object = Nothing
        Dim spName As String = Nothing

        Try
            spName = "DeSoft_spGetApplicationDownloadsPageUrl"

            data = Database.SqlServer.GetDataValueSP(GetConnectionString(), _
                                                     spName, New Database.SqlServer.ParameterInfoStructure() _
                                                    {Database.SqlServer.CreateParam("@ApplicationID", DbType.Int32, 4, ApplicationID, ParameterDirection.Input, TypeCode.Int32), _
                                                     Database.SqlServer.CreateParam("@Version", DbType.String, 50, Application.ProductVersion, ParameterDirection.Input, TypeCode.String)})
            ' Both database lookups return Nothing when the procedure yields Nothing or DBNull, or
            ' when any exception occurs.
            If Not IsNothing(data) AndAlso Not IsDBNull(data) Then ret = Convert.ToString(data)
        Catch ex As Exception
        End Try

        Return ret
    End Function

    Private Shared Function GetApplicationLatestVersion(ByVal ApplicationID As Integer) As String
        Dim ret As String = Nothing
        Dim data As Object = Nothing
        Dim spName As String = Nothing

        Try
            spName = "DeSoft_spGetApplicationLatestVersion"

            data = Database.SqlServer.GetDataValueSP(GetConnectionString(), _
                                                     spName, New Database.SqlServer.ParameterInfoStructure() _
                                                    {Database.SqlServer.CreateParam("@ApplicationID", DbType.Int32, 4, ApplicationID, ParameterDirection.Input, TypeCode.Int32)})
            If Not IsNothing(data) AndAlso Not IsDBNull(data) Then ret = Convert.ToString(data)
        Catch ex As Exception
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' If the named entry is absent, ConnectionStrings returns Nothing and reading ConnectionString
    ''' throws; the lookup methods catch that and return Nothing.
    ''' </summary>
    Private Shared Function GetConnectionString() As String
        ' The login is the host program's setting (its .config file), not part of this library.
        Return Configuration.ConfigurationManager.ConnectionStrings("SoldalinDeploymentAutoUpdater").ConnectionString
    End Function

    Private Shared Function MdacVersionIsAcceptable() As Boolean
        ' A negative comparison against "2.6" makes Update and CheckForUpdate open the fixed
        ' downloads page and return False without checking versions.
        Return (Helpers.CompareProductVersions(GetMdacVersion, "2.6") >= 0)
    End Function

    Private Shared Function GetMdacVersion() As String
        Dim ret As String = ""
        Try
            ' Read errors are swallowed here, so GetMdacVersion itself never throws.
            ret = Helpers.GetRegKeyValue("SOFTWARE\Microsoft\DataAccess", "FullInstallVer")
        Catch ex As Exception
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Value type passed ByVal, so each helper receives its own copy and changes made inside a
    ''' helper do not reach the caller.
    ''' </summary>
    Private Structure AutoUpdaterParams
        Public Property MyAppID() As Integer
        Public Property MyAppName() As String
        Public Property MyAppTitle() As String
        Public Property MyAppVersionCurr() As String
        Public Property MyAppVersionNew() As String
        Public Property MyAppDownloadsPageUrl() As String
        Public Property SilentCheck() As Boolean
        Public Property SilentUpdate() As Boolean
    End Structure
#End Region
#End Region

End Class
