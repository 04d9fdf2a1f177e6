Imports System.IO
Imports System.Threading
Partial Public Class FtpSyncAgent


#Region "PUBLIC EVENTS"

#End Region

#Region "PRIVATE VARIABLES"
    Private _CurrentActivity As String

#End Region

#Region "PUBLIC METHODS"
    ''' <summary>
    ''' Signals the token that SyncOnlyAsync creates for its run, and both folder loops check that
    ''' token before each folder. A call before any run has started does nothing, because no source
    ''' exists yet.
    ''' </summary>
    Public Sub RequestCancel()
        If _CancelSource IsNot Nothing Then
            _CancelSource.Cancel()
        End If
    End Sub
    ''' <summary>
    ''' Runs one whole update. It checks that WinSCP.com and the INI exist, reads the FTP account
    ''' and folder mappings, tests the login and creates a time-stamped backup folder. It then
    ''' synchronizes each mapping in order and, only if every folder succeeded, runs the files
    ''' listed in the INI. A cancellation or any other failure is logged, reported through
    ''' ReportProgress and rethrown to the caller.
    ''' </summary>
    Public Async Function SyncOnlyAsync() As Task
        ' Each run gets a new source, so a cancel left over from an earlier run cannot stop this
        ' one; RequestCancel always reaches the current source.
        _CancelSource = New CancellationTokenSource

        Try

            Log("==============================================")
            Log("891XAgent UPDATE START")
            Log("ENGINE: WinSCP.com")

            ' These counters and the failure list are shared fields, reset at the start of every
            ' run so that CalculatePercent and the final log see only this run's values.
            _TotalFiles = 0
            _ProcessedFiles = 0
            _TotalBytes = 0
            _CompletedBytes = 0
            _FailedItems.Clear()

            ' Both files are checked before any network work, so a broken install fails at once
            ' with the missing path in the message.
            If Not File.Exists(_WinScpCom) Then
                Throw New ApplicationException("WinSCP.com not found: " & _WinScpCom)
            End If

            If Not File.Exists(ApplicationHandler.iniFile) Then
                Throw New ApplicationException("891X.ini not found: " & ApplicationHandler.iniFile)
            End If

            ReportProgress(0, "", "Loading configuration...")

            Dim host As String = ReadIniValue(ApplicationHandler.iniFile, "FTP", "Host")
            Dim user As String = ReadIniValue(ApplicationHandler.iniFile, "FTP", "User")
            Dim password As String = ReadIniValue(ApplicationHandler.iniFile, "FTP", "Password")
            Dim portText As String = ReadIniValue(ApplicationHandler.iniFile, "FTP", "Port")

            Dim port As Integer = 21
            ' TryParse writes 0 into port when it fails, so 21 has to be assigned again: an empty
            ' or non-numeric Port entry such as "abc" ends as 21.
            If Not Integer.TryParse(portText, port) Then port = 21

            ' Port has a default, but host, user and password do not; a missing or whitespace-only
            ' value stops the run before any connection is made.
            If String.IsNullOrWhiteSpace(host) Then Throw New ApplicationException("FTP Host missing in INI.")
            If String.IsNullOrWhiteSpace(user) Then Throw New ApplicationException("FTP User missing in INI.")
            If String.IsNullOrWhiteSpace(password) Then Throw New ApplicationException("FTP Password missing in INI.")

            Dim mappings As List(Of FolderMapping) = LoadMappings(ApplicationHandler.iniFile)

            If mappings.Count = 0 Then
                Throw New ApplicationException("No Folder sections found in INI.")
            End If

            Log("FOLDERS FOUND: " & mappings.Count.ToString())
            Log("WinSCP.com: " & _WinScpCom)

            ReportProgress(0, "", "Testing Connection...")
            ' A failed login throws here, before the backup folder is created or any local folder
            ' is touched.
            Await TestConnectionAsync(host, user, password, port)

            ' The name is the start time down to the second, so runs sort by time; it is kept in
            ' _BackupSession for the rest of the class.
            _BackupSession = Date.Now.ToString("yyyy-MM-dd_HH-mm-ss")
            Dim backupPath As String = Path.Combine(_BackupRoot, _BackupSession)
            Directory.CreateDirectory(backupPath)

            Log("BACKUP: " & backupPath)

            ReportProgress(0, "", "Scanning remote folders...")

            ' The first pass only creates the local folders. A folder that cannot be created is
            ' recorded as failed, but the pass goes on with the rest.
            For Each map As FolderMapping In mappings

                _CancelSource.Token.ThrowIfCancellationRequested()

                Try
                    Log("----------------------------------------------")
                    Log("REMOTE: " & map.RemoteFolder)
                    Log("LOCAL : " & map.LocalFolder)

                    Directory.CreateDirectory(map.LocalFolder)

                Catch ex As Exception
                    Log("FOLDER PREP ERROR: " & map.RemoteFolder & " | " & ex.Message)
                    _FailedItems.Add(map.RemoteFolder)
                End Try

            Next

            ' From here the counters count folders, not files: each mapping is one step of
            ' progress.
            _TotalFiles = mappings.Count
            _ProcessedFiles = 0

            For Each map As FolderMapping In mappings

                _CancelSource.Token.ThrowIfCancellationRequested()

                Try

                    ' This is the percent done before the current folder; for example, 1 of 4 done
                    ' gives 25. _TotalFiles is at least 1, because an empty mapping list was
                    ' rejected above.
                    Dim percent As Integer =
                    CInt(_ProcessedFiles / _TotalFiles * 100)

                    ReportProgress(percent, map.LocalFolder,
                   "Updating (" & (_ProcessedFiles + 1).ToString() & "/" & _TotalFiles.ToString() & ") : " & map.RemoteFolder)

                    Await SynchronizeFolderAsync(host, user, password, port, map)

                    _ProcessedFiles += 1

                    Dim done As Integer =
                    CInt(_ProcessedFiles / _TotalFiles * 100)

                    ReportProgress(done, map.LocalFolder,
                   map.RemoteFolder & " updated")

                Catch ex As OperationCanceledException
                    ' Cancellation is rethrown so that the general handler below cannot turn it
                    ' into a per-folder error, and the whole run stops.
                    Throw

                Catch ex As Exception
                    Log("FOLDER ERROR: " & map.RemoteFolder & " | " & ex.Message)
                    _FailedItems.Add(map.RemoteFolder)
                    ' A failed folder still advances the counter, so later percentages still reach
                    ' 100 and the remaining folders are still tried.
                    _ProcessedFiles += 1
                End Try

            Next

            ' Any folder error makes the run fail only after every folder has been tried, so the
            ' caller gets an exception and RunFilesFromIni is skipped.
            If _FailedItems.Count > 0 Then
                Log("----------------------------------------------")
                Log("UPDATE FINISHED WITH ERRORS.")
                For Each item As String In _FailedItems
                    Log("FAILED: " & item)
                Next


                Log("==============================================")
                Throw New ApplicationException(
            "Update completed with " &
            _FailedItems.Count.ToString() &
            " error(s). Please run updater again.")
            End If

            ReportProgress(100, "", "Update completed.")

            Log("891XAgent UPDATE COMPLETE")
            Log("TOTAL FILES: " & _TotalFiles.ToString())
            Log("TOTAL BYTES: " & _TotalBytes.ToString())

            Log("----------------------------------------------")
            ' Reached only after an update with no failed folders.
            RunFilesFromIni(ApplicationHandler.iniFile)
            Log("==============================================")

        Catch ex As OperationCanceledException
            Log("UPDATE CANCELLED BY USER")
            ' The status shows the percent from CalculatePercent instead of jumping to 0 or 100.
            ReportProgress(CalculatePercent(), "", "Update cancelled.")
            Throw

        Catch ex As Exception
            Log("UPDATE ERROR: " & ex.ToString())
            ReportProgress(CalculatePercent(), "", "Update failed. Run again to retry.")
            Throw
        End Try

    End Function
#End Region

#Region "PRIVATE METHODS"


#End Region


#Region "TEST FTP"
    ''' <summary>
    ''' Writes a WinSCP script that opens the FTP session and runs pwd, then runs it through
    ''' RunWinScpAsync. A non-zero exit code throws with the tool's output.
    ''' </summary>
    Private Async Function TestConnectionAsync(host As String,
                                           user As String,
                                           password As String,
                                           port As Integer) As Task

        Log("TEST FTP CONNECTION")

        Dim script As New Text.StringBuilder
        ' batch abort ends the script with an error on any failed command, and confirm off
        ' suppresses prompts, so the script never waits for input.
        script.AppendLine("option batch abort")
        script.AppendLine("option confirm off")
        ' The script holds only the %FTP_PASSWORD% placeholder; the real password is passed to
        ' RunWinScpAsync as a separate argument.
        script.AppendLine("open ftp://" &
                      EscapeWinScpPassword(user) &
                      ":" &
                      "%FTP_PASSWORD%" &
                      "@" &
                      ExtractHost(host) &
                      ":" &
                      port.ToString())
        script.AppendLine("pwd")
        script.AppendLine("exit")

        ' The GUID in the name keeps two runs from sharing one script file.
        Dim tempScript As String =
    Path.Combine(
        Path.GetTempPath(),
        "891XAgent_Test_" &
        Guid.NewGuid().ToString("N") &
        ".txt")

        Try
            File.WriteAllText(tempScript,
                          script.ToString(),
                          Text.Encoding.UTF8)

            Dim result As ProcessResult =
        Await RunWinScpAsync(tempScript, "", Nothing, password)

            If result.ExitCode <> 0 Then
                Throw New ApplicationException(
            "WinSCP FTP connection failed." &
            Environment.NewLine &
            result.Output)
            End If

        Finally
            ' Errors while deleting the script are ignored, so they cannot replace the connection
            ' result or the exception being thrown.
            Try
                If File.Exists(tempScript) Then
                    File.Delete(tempScript)
                End If
            Catch
            End Try

        End Try

        Log("FTP CONNECTION OK")

    End Function

#End Region


End Class
