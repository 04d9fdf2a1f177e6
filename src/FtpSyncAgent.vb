Imports System.IO
Imports System.Text
Imports System.Threading

Partial Public Class FtpSyncAgent

    ''' <summary>
    ''' Cancels the running WinSCP process. RunWinScpAsync registers on this source's token, so the
    ''' source must be assigned before a sync starts.
    ''' </summary>
    Private _CancelSource As CancellationTokenSource

    ''' <summary>
    ''' Requests cancellation from any thread. Exceptions are swallowed, including
    ''' ObjectDisposedException from a disposed source, so the call cannot fail for the caller.
    ''' </summary>
    Public Sub CancelUpdate()
        Try
            If _CancelSource IsNot Nothing Then
                _CancelSource.Cancel()
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Raised synchronously on whichever thread calls ReportProgress. That includes the thread-pool
    ''' threads that deliver WinSCP output lines, so handlers that touch UI must marshal the call
    ''' themselves.
    ''' </summary>
    Public Event ProgressChanged(sender As Object, e As AgentProgressEventArgs)

    ''' <summary>
    ''' One configured pair: the remote path, already normalized by NormalizeRemote, and the trimmed
    ''' local path that WinSCP makes match it.
    ''' </summary>
    Private Class FolderMapping
        Public Property RemoteFolder As String
        Public Property LocalFolder As String
    End Class

    ''' <summary>
    ''' The WinSCP exit code plus its combined stdout and stderr text.
    ''' </summary>
    Private Class ProcessResult
        Public Property ExitCode As Integer
        Public Property Output As String
    End Class

    Private ReadOnly _BackupRoot As String
    Private ReadOnly _LogFile As String
    ''' <summary>
    ''' Full path of WinSCP's console executable, expected in the application directory.
    ''' </summary>
    Private ReadOnly _WinScpCom As String

    ''' <summary>
    ''' Subfolder under _BackupRoot for this run's backups. BackupDirectory combines it with the
    ''' mapped folder's name.
    ''' </summary>
    Private _BackupSession As String = ""

    ''' <summary>
    ''' These counters are only read here, by CalculatePercent and ReportProgress, which pass them
    ''' to listeners as they stand.
    ''' </summary>
    Private _TotalFiles As Integer = 0
    Private _ProcessedFiles As Integer = 0
    Private _TotalBytes As Long = 0
    Private _CompletedBytes As Long = 0
    Private _FailedItems As New List(Of String)

    Private Const FTP_HOST As String = "ftp://updates.example"

    Public Sub New()
        Dim baseDir As String = AppDomain.CurrentDomain.BaseDirectory

        ' The log and WinSCP.com both resolve against the application base directory, not the
        ' current working directory.
        _LogFile = Path.Combine(baseDir, "WELDEZOAgent.log")
        _WinScpCom = Path.Combine(baseDir, "WinSCP.com")

        _BackupRoot = "C:\SyncAgent.Backups"
    End Sub

    ''' <summary>
    ''' Backs up the local folder, writes a one-shot WinSCP script that logs in and runs
    ''' "synchronize local", then runs it. A nonzero exit becomes an exception carrying the tail of
    ''' WinSCP's log. The temporary script and log paths are deleted in every case.
    ''' </summary>
    Private Async Function SynchronizeFolderAsync(
    host As String,
    user As String,
    password As String,
    port As Integer,
    mapping As FolderMapping
) As Task

        Dim localFolder As String =
        mapping.LocalFolder

        Dim remoteFolder As String =
        mapping.RemoteFolder

        ' The script and log paths come from temp file names with a suffix, so WinSCP gets fresh
        ' paths inside the temp folder.
        Dim script As String =
        Path.GetTempFileName() & ".$.$.txt"

        Dim winScpLog As String =
        Path.GetTempFileName() & ".$.$.log"


        Try

            ReportProgress(
            CalculatePercent(),
            localFolder,
            "Preparing synchronization."
        )

            ' Created first so the synchronize command has a local target even on the first run.
            Directory.CreateDirectory(
            localFolder
        )

            ' Runs before the synchronization, so the folder's current contents are copied out
            ' before WinSCP changes them.
            BackupDirectory(
            localFolder
        )

            ' The script has three lines: open, synchronize, exit. Without "exit", WinSCP would
            ' wait for more commands and the run would never end.
            Dim lines As New List(Of String)

            'Login
            lines.Add(
            "open ftp://" & user & ":" &
            "%FTP_PASSWORD%@" & ExtractHost(host) &
            ":" & port & " -explicit" &
            " -rawconfig=Counters\BaseReceived=0" &
            " -rawconfig=Counters\TotalTransfers=0" &
            " -rawconfig=Counters\TransfersQueue=0"
        )

            'Sync
            lines.Add(
            "synchronize local " &
            QuoteWinScp(localFolder) & " " _
            & QuoteWinScp(remoteFolder)
        )

            'Exit
            lines.Add("exit")

            'Write Script
            File.WriteAllText(
            script,
            String.Join(
                Environment.NewLine,
                lines
            ),
            Encoding.UTF8
        )

            ' Each non-blank output line becomes a progress status line. The percent is recomputed
            ' from the shared counters, not from WinSCP's output.
            Dim result As ProcessResult =
            Await RunWinScpAsync(
            script,
            winScpLog,
            Sub(line)

                If Not String.IsNullOrWhiteSpace(
                line
            ) Then

                    ReportProgress(
                    CalculatePercent(),
                    mapping.LocalFolder,
                    line.Trim()
                )

                End If

            End Sub,
            password
        )

            ' A nonzero exit code is WinSCP's failure signal. The output is not parsed for errors.
            If result.ExitCode <> 0 Then

                Dim msg As String =
                "WINSCP FAILED ExitCode: " _
                & result.ExitCode

                If File.Exists(
                winScpLog
            ) Then

                    Dim logText =
                    File.ReadAllText(
                    winScpLog
                )

                    ' Keeps only the last 1500 characters, where WinSCP writes the failure. For a
                    ' 4000-character log this is Substring(2500).
                    If logText.Length > 1500 Then

                        logText =
                        logText.Substring(
                        logText.Length - 1500
                    )

                    End If

                    msg &=
                    Environment.NewLine _
                    & Environment.NewLine _
                    & logText

                End If

                ' The caller receives this; the Finally below still removes both temp files.
                Throw New Exception(msg)

            End If

        Finally

            Try
                ' Each delete sits in its own Try, so a failure on the script does not skip
                ' deleting the log.
                File.Delete(script)
            Catch
            End Try

            Try
                File.Delete(winScpLog)
            Catch
            End Try

        End Try

    End Function

    ''' <summary>
    ''' Starts WinSCP.com with the script, collects stdout and stderr into one buffer, and forwards
    ''' each line to onLine. It awaits exit on a worker thread while a cancellation registration
    ''' kills the process. The full output is logged and returned with the exit code.
    ''' </summary>
    Private Async Function RunWinScpAsync(
    scriptFile As String,
    Optional winScpLog As String = "",
    Optional onLine As Action(Of String) = Nothing,
    Optional password As String = ""
) As Task(Of ProcessResult)

        ' Placeholder only; it is always overwritten with the real exit code once the process has
        ' exited.
        Dim result As Integer = -1

        Dim winScpProcess As Process = New Process()

        With winScpProcess.StartInfo
            .FileName = _WinScpCom
            ' /ini=nul makes WinSCP neither read nor save a configuration, so stored settings
            ' cannot change the script's behaviour.
            .Arguments =
            "/ini=nul " &
            "/script=" & QuoteWinScp(scriptFile) & " " &
            "/log=" & QuoteWinScp(winScpLog)

            ' Redirection needs UseShellExecute off; CreateNoWindow keeps the console window
            ' hidden.
            .UseShellExecute = False
            .RedirectStandardOutput = True
            .RedirectStandardError = True
            .CreateNoWindow = True
            ' The script names %FTP_PASSWORD%, so the password is never written to the script file.
            .EnvironmentVariables("FTP_PASSWORD") = EscapeWinScpPassword(password)

            ' Decodes the redirected streams as UTF-8, so non-ASCII file names in the output are
            ' read correctly.
            .StandardOutputEncoding = Encoding.UTF8
            .StandardErrorEncoding = Encoding.UTF8
        End With

        ' Shared by both stream handlers, which run on thread-pool threads, hence the SyncLock
        ' around each append.
        Dim output As New StringBuilder()

        AddHandler winScpProcess.OutputDataReceived,
        Sub(sender, e)

            ' A Nothing Data marks the end of the stream, not an empty line, so it is skipped.
            If Not e.Data Is Nothing Then

                SyncLock output

                    output.AppendLine(e.Data)

                End SyncLock

                If onLine IsNot Nothing Then

                    ' A throwing callback is ignored, so a progress listener cannot stop output
                    ' collection.
                    Try
                        onLine(e.Data)
                    Catch
                    End Try

                End If
            End If

        End Sub

        AddHandler winScpProcess.ErrorDataReceived,
        Sub(sender, e)

            If Not e.Data Is Nothing Then

                SyncLock output

                    output.AppendLine(e.Data)

                End SyncLock

                If onLine IsNot Nothing Then

                    Try
                        onLine(e.Data)
                    Catch
                    End Try

                End If

            End If

        End Sub

        winScpProcess.Start()

        ' Async reading must start right after Start; if the pipes were not drained, WinSCP could
        ' block on a full pipe.
        winScpProcess.BeginOutputReadLine()
        winScpProcess.BeginErrorReadLine()

        ' Cancelling the token kills WinSCP if it is still running. The killed process then exits
        ' with a nonzero code, which SynchronizeFolderAsync turns into an exception. Disposing the
        ' registration after the wait stops a later cancel from touching this process.
        Using _CancelSource.Token.Register(
        Sub()

            Try

                If Not winScpProcess.HasExited Then
                    winScpProcess.Kill()
                End If

            Catch
            End Try

        End Sub
    )

            Await Task.Run(
            Sub()
                ' The parameterless WaitForExit also waits until the redirected streams reach end
                ' of file, so the buffer is complete before ExitCode and output are read.
                winScpProcess.WaitForExit()
            End Sub
        )

        End Using

        result = winScpProcess.ExitCode

        ' Disposed after ExitCode is read, because the exit code is not available once the object
        ' is disposed.
        winScpProcess.Dispose()

        Log(
        "=== WINSCP OUTPUT ===" & Environment.NewLine &
        output.ToString()
    )

        Return New ProcessResult With {
        .ExitCode = result,
        .Output = output.ToString()
    }

    End Function
    ''' <summary>
    ''' Copies an existing folder to _BackupRoot\_BackupSession\&lt;leaf folder name&gt;. A missing
    ''' folder is skipped. Errors are only logged, so a failed backup never stops the sync. Two
    ''' mapped folders with the same leaf name share one target, and the later copy overwrites files
    ''' with matching names.
    ''' </summary>
    Private Sub BackupDirectory(sourceDirectory As String)
        Dim folderInfo As DirectoryInfo

        If Not Directory.Exists(
            sourceDirectory
        ) Then
            Return
        End If

        folderInfo = New DirectoryInfo(
            sourceDirectory
        )

        Dim relativeName As String =
            folderInfo.Name

        Dim target As String =
            Path.Combine(
                _BackupRoot,
                _BackupSession,
                relativeName
            )

        Try
            CopyDirectory(
                sourceDirectory,
                target
            )

            Log(
                "BACKUP DIRECTORY: " _
                & sourceDirectory
            )

        Catch ex As Exception
            Log(
                "BACKUP DIRECTORY ERROR: " _
                & sourceDirectory &
                " | " &
                ex.Message
            )

        End Try

    End Sub

    ''' <summary>
    ''' Recursive copy: files first, overwriting existing targets, then each subfolder under the
    ''' same name. Directory.CreateDirectory does nothing when the folder already exists.
    ''' </summary>
    Private Sub CopyDirectory(
    source As String,
    destination As String
)

        Directory.CreateDirectory(destination)

        Dim sourceFile As String

        For Each sourceFile In Directory.GetFiles(source)

            Dim targetFile As String =
            Path.Combine(
                destination,
                Path.GetFileName(sourceFile)
            )

            File.Copy(
            sourceFile,
            targetFile,
            True
        )

        Next

        Dim subDirectory As String

        For Each subDirectory In Directory.GetDirectories(source)

            Dim targetDirectory As String =
            Path.Combine(
                destination,
                Path.GetFileName(subDirectory)
            )

            CopyDirectory(
            subDirectory,
            targetDirectory
        )

        Next

    End Sub

    ''' <summary>
    ''' Reads sections Folder1, Folder2, and so on, up to Folder999. The first section without a
    ''' RemoteFolder ends the list, so numbering gaps cut off later sections. A section with a
    ''' RemoteFolder but no LocalFolder is skipped and scanning goes on.
    ''' </summary>
    Private Function LoadMappings(iniFile As String) As List(Of FolderMapping)
        Dim result As New List(Of FolderMapping)

        Dim index As Integer

        For index = 1 To 999

            Dim section As String = "Folder" & index.ToString()

            ' Each ReadIniValue call rereads the whole file, so every section index costs two full
            ' reads.
            Dim remoteFolder As String =
                ReadIniValue(iniFile, section, "RemoteFolder")

            Dim localFolder As String =
                ReadIniValue(iniFile, section, "LocalFolder")

            If String.IsNullOrWhiteSpace(
                remoteFolder
            ) Then
                Exit For
            End If

            If String.IsNullOrWhiteSpace(
                localFolder
            ) Then
                Continue For
            End If

            result.Add(
                New FolderMapping With {
                    .RemoteFolder = NormalizeRemote(remoteFolder),
                    .LocalFolder = localFolder.Trim()
                }
            )

        Next

        Return result

    End Function

    ''' <summary>
    ''' A minimal INI lookup. Sections and keys match case-insensitively, and the first matching key
    ''' found anywhere in the file wins, even across repeated sections. It returns "" for a missing
    ''' file, section or key, so callers cannot tell an empty value from an absent one.
    ''' </summary>
    Private Function ReadIniValue(fileName As String, section As String, key As String) As String
        Dim currentSection As String = ""

        If Not File.Exists(fileName) Then
            Return ""
        End If

        For Each source As String In File.ReadAllLines(fileName)

            Dim line As String = source.Trim()

            If String.IsNullOrWhiteSpace(
                line
            ) Then
                Continue For
            End If

            ' Lines beginning with ";" or "#" are comments.
            If line.StartsWith(";") OrElse line.StartsWith("#") Then
                Continue For
            End If

            ' "[ Folder1 ]" becomes the section "Folder1", because the inner text is trimmed.
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                currentSection = line.Substring(
                    1,
                    line.Length - 2
                ).Trim()

                Continue For
            End If

            If Not String.Equals(
                currentSection,
                section,
                StringComparison.OrdinalIgnoreCase
            ) Then
                Continue For
            End If

            Dim index As Integer =
                line.IndexOf("="c)

            ' A line with no "=" (-1) or with nothing before it, such as "=x" (0), carries no key
            ' and is skipped.
            If index <= 0 Then
                Continue For
            End If

            Dim currentKey As String =
                line.Substring(
                    0,
                    index
                ).Trim()

            If String.Equals(
                currentKey,
                key,
                StringComparison.OrdinalIgnoreCase
            ) Then
                ' Only the first "=" splits the line, so "Path=a=b" gives "a=b".
                Return line.Substring(
                    index + 1
                ).Trim()
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Makes a WinSCP remote path: backslashes become slashes, there is one leading slash, and no
    ''' trailing one. For example, " data\in\ " becomes "/data/in", and "\" or blank input becomes
    ''' "/".
    ''' </summary>
    Private Function NormalizeRemote(remotePath As String) As String
        If String.IsNullOrWhiteSpace(remotePath) Then
            Return "/"
        End If

        Dim result As String = remotePath.Trim()

        result = result.Replace(
            "\"c,
            "/"c
        )

        If Not result.StartsWith("/") Then
            result = "/" & result
        End If

        ' The root keeps its slash; any other path loses its trailing ones.
        result = result.TrimEnd("/"c)
        Return If(result = "", "/", result)
    End Function

    Private Function ExtractHost(ftpHost As String) As String
        Dim result As String = ftpHost.Trim()

        result = RemovePrefixCaseInsensitive(
            result,
            "ftpes://"
        )

        result = RemovePrefixCaseInsensitive(
            result,
            "ftp://"
        )

        Return result.TrimEnd("/"c)
    End Function

    Private Function RemovePrefixCaseInsensitive(value As String, prefix As String) As String
        If value.StartsWith(
            prefix,
            StringComparison.OrdinalIgnoreCase
        ) Then
            Return value.Substring(
                prefix.Length
            )
        End If

        Return value
    End Function

    ''' <summary>
    ''' Wraps a value in double quotes and doubles any quotes inside. For example, a"b becomes
    ''' "a""b". Nothing becomes a pair of empty quotes.
    ''' </summary>
    Private Function QuoteWinScp(value As String) As String
        If value Is Nothing Then
            Return """"""
        End If

        Return """" &
               value.Replace(
                   """",
                   """"""
               ) &
               """"
    End Function

    Private Function QuoteArgument(value As String) As String
        Return QuoteWinScp(value)
    End Function

    ''' <summary>
    ''' The password goes into the user:password@host URL of the open command, so reserved
    ''' characters such as @, : or / are percent-encoded to keep the URL parseable.
    ''' </summary>
    Private Function EscapeWinScpPassword(value As String) As String
        If value Is Nothing Then
            Return ""
        End If

        Return System.Uri.EscapeDataString(value)
    End Function

    ''' <summary>
    ''' Truncates instead of rounding, so 3 of 8 files gives 37.5, which becomes 37. A zero total
    ''' gives 0, which avoids division by zero.
    ''' </summary>
    Private Function CalculatePercent() As Integer
        If _TotalFiles <= 0 Then
            Return 0
        End If

        Dim raw As Double =
            _ProcessedFiles /
            _TotalFiles * 100.0

        If raw < 0 Then
            raw = 0
        End If

        If raw > 100 Then
            raw = 100
        End If

        Return CInt(
            Math.Truncate(raw)
        )

    End Function

    ''' <summary>
    ''' Clamps the percent to 0 through 100 and copies the current counters into the event
    ''' arguments.
    ''' </summary>
    Private Sub ReportProgress(percent As Integer, currentFile As String, status As String)
        If percent < 0 Then
            percent = 0
        End If

        If percent > 100 Then
            percent = 100
        End If

        RaiseEvent ProgressChanged(
            Me,
            New AgentProgressEventArgs With {
                .Percent = percent,
                .CurrentFile = currentFile,
                .Status = status,
                .DownloadedBytes = _CompletedBytes,
                .TotalBytes = _TotalBytes,
                .CurrentFileNumber = _ProcessedFiles,
                .TotalFiles = _TotalFiles
            }
        )
    End Sub

    ''' <summary>
    ''' Starts the paths listed as File1, File2, and so on in the [RunFiles] section, up to File999.
    ''' The first empty key stops the loop. Missing files and launch errors are logged, and the loop
    ''' goes on with the next key.
    ''' </summary>
    Private Sub RunFilesFromIni(iniFile As String)
        Log("RUNFILES START")

        Dim index As Integer = 1

        Do While index <= 999

            Dim key As String = "File" & index.ToString()

            Dim value As String =
                ReadIniValue(
                iniFile,
                "RunFiles",
                key
            )

            If String.IsNullOrWhiteSpace(
            value
        ) Then
                Exit Do
            End If

            Try

                If File.Exists(
                value
            ) Then

                    ' Process.Start with a single path does not wait, so the started programs run
                    ' on their own after this loop ends.
                    System.Diagnostics.Process.Start(
                    value
                )

                    Log(
                    "RUN FILE: " &
                    value
                )

                Else

                    Log(
                    "RUN FILE NOT FOUND: " &
                    value
                )

                End If

            Catch ex As Exception

                Log(
                "RUN FILE ERROR: " _
                & value &
                " | " &
                ex.Message
            )

            End Try

            index += 1

        Loop

        Log("RUNFILES END")

    End Sub

    ''' <summary>
    ''' Adds a timestamped UTF-8 line to the log file. Any I/O error is swallowed so that logging
    ''' can never break a sync.
    ''' </summary>
    Private Sub Log(message As String)
        Try
            Dim line As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " | " & message

            File.AppendAllText(
                _LogFile,
                line & Environment.NewLine,
                Encoding.UTF8
            )
        Catch
        End Try
    End Sub

End Class
