Imports System.Net
Imports System.Diagnostics
Imports System.Reflection
Imports System.Windows.Forms  '  must add reference to System.Windows.Forms.dll to get access

''' <summary>
''' Holds all the helper functions.
''' </summary>
Public NotInheritable Class Helpers

    ''' <summary>
    ''' Appends a trailing backslash unless one is already there, so an empty string becomes "\".
    ''' </summary>
    Public Shared Function AddDirectorySlash(ByVal dir As String) As String
        '  make sure the path contains a closing backslash
        If Right(dir, 1) <> "\" Then dir &= "\"

        Return dir
    End Function    '  AddDirectorySlash()

    ''' <summary>
    ''' Opens the address through the Windows shell, so the user's default handler for it starts.
    ''' Returns True only once Run has been called. No connection, a Nothing address or any
    ''' exception gives False. The connection test runs before the Nothing check, so even a Nothing
    ''' address costs a web request.
    ''' </summary>
    Public Shared Function NavigateToUrl(ByVal Url As String) As Boolean

        ' False is set up front so every Exit Function and every swallowed exception reports
        ' failure.
        NavigateToUrl = False

        Dim wshShell As Object = Nothing

        Try

            If ConnectionAvailable() Then

                '  Must use Late Binding when referencing the COM library
                '  otherwise this code will only work with a single version of it
                '  (Early Binding)
                If IsNothing(Url) Then Exit Function

                wshShell = CreateObject("WScript.Shell")
                ' Window style 1 shows the window normally. False returns at once instead of
                ' waiting for the launched program to exit.
                wshShell.Run(Url, 1, False)
                NavigateToUrl = True

            Else
                DisplayNoConnectionMessage()
                Exit Function

            End If

        Catch ex As Exception
            '  do nothing -- silent
        Finally
            wshShell = Nothing
        End Try

    End Function    '  NavigateToUrl()

    ''' <summary>
    ''' Returns the trimmed product version from the file's version resource. If the file is
    ''' missing, it returns Nothing. If reading fails, it shows an error box and returns Nothing.
    ''' </summary>
    Public Shared Function GetProductVersion(ByVal path As String) As String

        Dim retVal As String = Nothing

        Try
            If System.IO.File.Exists(path) Then

                Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(path)

                retVal = Trim(fvi.ProductVersion)

            End If

        Catch ex As Exception
            MessageBox.Show("Error occurred while retrieving the application's product version: " & ex.Message, Assembly.GetEntryAssembly().GetName().Name & " [Contoso Corp.]", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End Try

        Return retVal

    End Function    '  GetProductVersion()

    Public Shared Function CompareProductVersions(ByVal Version1 As String, ByVal Version2 As String) As Integer

        Dim retVal As Integer = 0

        Try
            Dim array1() As String = Split(Version1, ".")    '  e.g.:
            Dim array2() As String = Split(Version2, ".")    '  v1.2.1.0
            '  Take each array object and compare the two values

            Dim ver1 As Decimal = 0.0@
            Dim ver2 As Decimal = 0.0@

            Dim ver1Arr As Integer = array1.Length
            Dim ver2Arr As Integer = array2.Length

            Dim i As Integer = 0
            ' Runs to the end of the longer version so its extra parts are still compared against
            ' 0.
            Dim lastIndex As Integer = Math.Max(ver1Arr, ver2Arr) - 1

            ' Stops at the first part that differs; later parts do not change the result.
            Do While retVal = 0 And i <= lastIndex
                ' Reset every pass; otherwise a part missing on one side would reuse that side's
                ' previous number.
                ver1 = 0.0@
                ver2 = 0.0@

                ' To avoid an index error. Ex. "1" split on "." will not contain any period, so the loop should break
                ' This check prevents index outside of an array error
                If i < ver1Arr Then
                    If array1(i) <> "" Then ver1 = CDec(array1(i))

                End If
                If i < ver2Arr Then
                    If array2(i) <> "" Then ver2 = CDec(array2(i))
                End If

                retVal = Decimal.Compare(ver1, ver2)
                i += 1
            Loop

        Catch ex As Exception
            MessageBox.Show("Error occurred while retrieving the application's product version: " & ex.Message, Assembly.GetEntryAssembly().GetName().Name & " [Contoso Corp.]", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End Try

        Return retVal

    End Function    '  CompareProductVersions()

    ''' <summary>
    ''' This function returns an array where each element is a piece of data from the file, separated by the delimiter.
    ''' If the file does not exist or there is no text in the file, Nothing is returned.
    ''' </summary>
    ''' <param name="path">The path of the file to open.</param>
    ''' <param name="Delimiter">The characters used to separate individual pieces of data.</param>
    ''' <returns>An array where each element is an individual data item.  Null at the end of the file is discluded.</returns>
    Public Shared Function GetFileContents(ByVal path As String, Optional ByVal delimiter As String = "") As String()

        Dim fileDataSplit() As String = Nothing

        Try

            If System.IO.File.Exists(path) Then

                Using objReader As New System.IO.StreamReader(path)

                    ' All line breaks and tabs are removed before splitting, so lines run together and
                    ' a newline cannot serve as the delimiter. With the default empty delimiter, Split
                    ' returns the whole text as one element.
                    Dim fileData As String = CleanupString(objReader.ReadToEnd)
                    objReader.Close()

                    ' A file that is empty or holds only whitespace returns Nothing, not an empty
                    ' array.
                    If fileData <> "" Then
                        fileDataSplit = Split(fileData, delimiter)
                    End If

                End Using

            End If

        Catch ex As Exception
        End Try

        ' Nothing is also returned when reading fails, since errors are swallowed.
        Return fileDataSplit

    End Function    '  GetFileContents()

    ''' <summary>
    ''' Remove all hidden special characters (e.g. NULL character at the end of the file)
    ''' </summary>
    Private Shared Function CleanupString(ByVal str As String) As String

        ' Clean up the data to make sure no white space or otherwise is included
        str = Replace(str, vbCr & vbLf, "")
        str = Replace(str, vbCr, "")
        str = Replace(str, vbFormFeed, "")
        str = Replace(str, vbLf, "")
        str = Replace(str, vbCrLf, "")
        str = Replace(str, vbTab, "")
        str = Replace(str, vbVerticalTab, "")

        ' Trim removes only spaces. The control characters above were removed anywhere in the
        ' text, not just at the ends.
        str = Trim(str)

        'Remove the null character at the end of the file
        Dim strLength As Integer = str.Length - 1
        ' Only the final character is checked: a trailing "?" is dropped once, and a "?" elsewhere
        ' is kept.
        Dim nullLocation As Integer = str.LastIndexOf("?")

        ' Removing the trailing 'null' character from the string
        If strLength >= 0 AndAlso strLength = nullLocation Then
            str = str.Remove(strLength, 1)
        End If

        Return str

    End Function    '  CleanupString()

    ''' <summary>
    ''' ProcName is matched without the .exe extension, as Process.GetProcessesByName expects. No
    ''' matching process gives an empty array, so the loop does nothing and True is returned.
    ''' </summary>
    Public Shared Function KillProcess(ByVal ProcName As String) As Boolean

        If Not EnablePerformanceCounter() Then
            Return False
        End If

        Dim processes() As Process = Nothing

        Try
            processes = Process.GetProcessesByName(ProcName)
        Catch ex As Exception
            MessageBox.Show("Error occurred while attempting to retrieve all instances of process " & ProcName & ": " & ex.Message, Assembly.GetEntryAssembly().GetName().Name & " [Contoso Corp.]", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

        If Not IsNothing(processes) Then
            '  kill all the processes running the ProcName

            Dim Proc As Process = Nothing

            Try
                For Each Proc In processes
                    ' Kill does not wait for the process to exit. The first failure ends the loop
                    ' and returns False, and any later instances keep running.
                    Proc.Kill()
                Next
            Catch ex As Exception
                MessageBox.Show("Error occurred while attempting to close all instances of process " & ProcName & ": " & ex.Message, Assembly.GetEntryAssembly().GetName().Name & " [Contoso Corp.]", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End Try

        Else
            '  no instances of ProcName are open, no need to close it
            Return False

        End If

        Return True

    End Function    '  KillProcess()

    ''' <summary>
    ''' By default Disable Performance Counters is enabled in the registry. If enabled, the Environment, Process, Thread and Process CpuUsage classes will throw exceptions.
    ''' </summary>
    ''' <param name="Enable">Specifies whether or not it should enable the PerformanceCountersRegKey</param>
    ''' <returns>False if an error occurred; otherwise True.</returns>
    Public Shared Function EnablePerformanceCounter(Optional ByVal Enable As Boolean = True) As Boolean

        ' Writes under HKEY_LOCAL_MACHINE, which needs administrative rights. Without them,
        ' opening the key for writing throws and False is returned. A missing key returns True
        ' with nothing changed.
        Dim RegKey As Microsoft.Win32.RegistryKey = Nothing

        Const PerformanceCountersRegKey As String = "SYSTEM\CurrentControlSet\Services\PerfProc\Performance"
        Const PerformanceCountersProperty As String = "Disable Performance Counters"
        Dim Disabled_cur As Integer = 0
        Dim Disabled_new As Integer = 0

        Try
            '  open the registry key containing the performance counter setting
            RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(PerformanceCountersRegKey, True)
            '  check if it opened successfully
            If Not IsNothing(RegKey) Then
                ' A missing value converts to 0, so it counts as counters enabled. With Enable
                ' False, the value is then created as 1.
                Disabled_cur = Convert.ToInt16(RegKey.GetValue(PerformanceCountersProperty))
                If Not IsNothing(Disabled_cur) Then
                    If Enable Then
                        Disabled_new = 0
                    Else
                        Disabled_new = 1
                    End If
                    ' Writing only when the value differs leaves the registry untouched in the
                    ' usual case. The Integer is stored as a DWORD.
                    If Disabled_cur <> Disabled_new Then
                        RegKey.SetValue(PerformanceCountersProperty, Disabled_new)
                    End If
                End If
            End If
        Catch ex As Exception
            Return False
        Finally
            If Not IsNothing(RegKey) Then
                RegKey.Close()
            End If
        End Try

        Return True

    End Function    '  EnablePerformanceCounter()

    ''' <summary>
    ''' Reads HKEY_LOCAL_MACHINE read-only and returns the value as text. A missing key, a missing
    ''' value or any error gives an empty string.
    ''' </summary>
    Public Shared Function GetRegKeyValue(ByVal KeyName As String, ByVal KeyAttribute As String) As String
        'this reads from the registry and returns the value
        ' keeping it as HKEY_LOCAL_MACHINE
        Dim RegKey As Microsoft.Win32.RegistryKey

        Dim RegKeyValueText As String = ""   'this variable holds the value from the registry as text
        Dim RegKeyValue As Object   'this holds the value from the registry
        RegKey = Nothing   'initializes RegKey as type Nothing
        Try
            RegKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(KeyName, False)
            If Not IsNothing(RegKey) Then
                RegKeyValue = RegKey.GetValue(KeyAttribute)
                RegKeyValueText = Convert.ToString(RegKeyValue)

            End If
        Catch ex As Exception

        Finally
            If Not IsNothing(RegKey) Then
                RegKey.Close()
            End If
        End Try
        Return RegKeyValueText    'return cleaned up variable

    End Function    '  GetRegKeyValue()

    ''' <summary>
    ''' True only when a request to the fixed address gets a response. Any exception counts as no
    ''' connection, including HTTP error statuses, which WebRequest raises as WebException. The
    ''' caller is blocked until the response arrives or the request times out.
    ''' </summary>
    Public Shared Function ConnectionAvailable() As Boolean

        Dim retVal As Boolean = True

        Dim url As New Uri("http://www.vendor.example/")

        Dim request As WebRequest = Nothing
        Dim response As WebResponse = Nothing

        Try
            request = WebRequest.Create(url)
            response = request.GetResponse

        Catch ex As Exception
            retVal = False
        Finally

            ' Closing the response frees its connection. Unclosed responses use up the per-host
            ' connection limit, and later requests wait.
            If Not IsNothing(response) Then
                response.Close()
                response = Nothing
            End If

            If Not IsNothing(request) Then
                request = Nothing
            End If

        End Try

        Return retVal

    End Function    '  ConnectionAvailable()

    Public Shared Sub DisplayNoConnectionMessage()
        MessageBox.Show("No internet connection available at this time. Please try again later.", GetMessageBoxTitle(), MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub '  DisplayNoConnectionMessage()

    Public Shared Function GetMessageBoxTitle() As String
        Return Assembly.GetEntryAssembly().GetName().Name & " (Contoso Corp.)"
    End Function    '  GetMessageBoxTitle()

End Class
