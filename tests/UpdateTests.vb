Imports System.IO

''' <summary>
''' Runs the update path end to end against a local FtpServer. Each test writes an INI through the
''' server, then drives either the home form on the shared UI thread or FtpSyncAgent directly.
''' Afterwards it checks downloaded files, logs, answered message boxes and error texts. Folder
''' builds the numbered INI sections, and AgentLog reads the agent's log from the test base
''' directory.
''' </summary>
Public Class UpdateTests

    ''' <summary>
    ''' Joins lines with LF only. For example, Folder(2, "/two", "X") gives
    ''' "[Folder2]\nRemoteFolder=/two\nLocalFolder=X\n", so several calls can be concatenated into
    ''' one INI.
    ''' </summary>
    Private Shared Function Folder(n As Integer, remote As String, local As String) As String
        Return $"[Folder{n}]{vbLf}RemoteFolder={remote}{vbLf}LocalFolder={local}{vbLf}"
    End Function

    Private Shared Function AgentLog() As String
        Return File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WELDEZOAgent.log"))
    End Function

    <Fact>
    Public Sub UpdateDownloadsTheRemoteFolderAndRunsTheRunFiles()
        Using server As New FtpServer()
            server.AddFile("891X/a.txt", "one")
            server.AddFile("891X/sub/b.txt", "two")
            Dim local = Path.Combine(FtpServer.Temp(), "Downloads")
            Dim marker = Path.Combine(FtpServer.Temp(), "ran")
            Dim runFile = TouchScript(marker)
            ' Run files go in a [RunFiles] section after the folders, and the script touches
            ' marker so the test can see that it ran.
            server.UseIni(Folder(1, "/891X", local) & $"[RunFiles]{vbLf}File1={runFile}")
            RunSta(Sub()
                       Using form As New MLFormsHome()
                           form.Show()
                           form.btnUpdate.PerformClick()
                           ' The wait ends on success or as soon as any message box has been
                           ' answered, so an error box stops it early instead of after the
                           ' 60-second default. Assert.Empty then reports that box.
                           WaitFor(Function() form.lblStatus.Text = "Update completed." OrElse Messages.Count > 0)
                           Assert.Empty(Messages)
                           Assert.Equal(100, form.ProgressBar1.Value)
                       End Using
                   End Sub)
            Assert.Equal("one", File.ReadAllText(Path.Combine(local, "a.txt")))
            Assert.Equal("two", File.ReadAllText(Path.Combine(local, "sub", "b.txt")))
            ' Download.log lives beside the application, and after an update its last line ends
            ' with the folder label "891X Core".
            Assert.EndsWith("| 891X Core", File.ReadAllLines(Path.Combine(Application.StartupPath, "Download.log")).Last())
            Assert.Contains("891XAgent UPDATE COMPLETE", AgentLog())
            ' This runs after RunSta returns and allows ten seconds, because the run file may
            ' still be starting after the update reports completion.
            Assert.True(WaitFor(Function() File.Exists(marker), 10))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateToolsSwitchesToTheToolsIniOnYes()
        ' The shipped 891XONE.ini names port 2121 and the folders /891XONE -> Tools.
        Using server As New FtpServer(listenPort:=2121)
            server.AddFile("891XONE/tool.txt", "tool")
            ' The Tools switch sets iniFile to a relative name, so this copy in the current
            ' directory is the file it resolves to.
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "891XONE.ini"), "891XONE.ini")
            Dim local = Path.GetFullPath("Tools")
            RunSta(Sub()
                       Using form As New MLFormsHome()
                           form.Show()
                           ' Answering No keeps 891X.ini, and answering Yes switches iniFile. OK
                           ' is then restored so the following update is not stopped by a box.
                           Answer = DialogResult.No
                           form.btnUpdateTools.PerformClick()
                           Assert.Equal("891X.ini", ApplicationHandler.iniFile)
                           Answer = DialogResult.Yes
                           form.btnUpdateTools.PerformClick()
                           Assert.Equal("891XONE.ini", ApplicationHandler.iniFile)
                           Answer = DialogResult.OK
                           form.btnUpdate.PerformClick()
                           ' The two confirmation prompts already fill Messages, so only a third
                           ' box, such as an error, ends the wait early.
                           WaitFor(Function() form.lblStatus.Text = "Update completed." OrElse Messages.Count > 2)
                       End Using
                   End Sub)
            ' Both clicks ask the same question. RunSta cleared Messages first, so exactly these
            ' two boxes appeared.
            Assert.Equal({"Do you want to update 891X now?", "Do you want to update 891X now?"}, Messages)
            Assert.Equal("tool", File.ReadAllText(Path.Combine(local, "tool.txt")))
        End Using
    End Sub

    <Fact>
    Public Async Function SyncErrorsNameTheirCause() As Task
        Using server As New FtpServer()
            server.UseIni(Folder(1, "/891X", FtpServer.Temp()))
            ' UseIni has just written the INI, so deleting it triggers the missing-INI error.
            File.Delete(ApplicationHandler.iniFile)
            Dim ex = Await Assert.ThrowsAsync(Of ApplicationException)(Function() New FtpSyncAgent().SyncOnlyAsync())
            Assert.StartsWith("891X.ini not found", ex.Message)

            ' The second UseIni argument supplies the FTP section, and an empty Host value counts
            ' as missing.
            server.UseIni(Folder(1, "/891X", FtpServer.Temp()), $"[FTP]{vbLf}Host={vbLf}Port={server.Port}")
            ex = Await Assert.ThrowsAsync(Of ApplicationException)(Function() New FtpSyncAgent().SyncOnlyAsync())
            Assert.Equal("FTP Host missing in INI.", ex.Message)

            ' The account is read from the INI; none is built in.
            server.UseIni(Folder(1, "/891X", FtpServer.Temp()), $"[FTP]{vbLf}Host=localhost{vbLf}Port={server.Port}")
            ex = Await Assert.ThrowsAsync(Of ApplicationException)(Function() New FtpSyncAgent().SyncOnlyAsync())
            Assert.Equal("FTP User missing in INI.", ex.Message)

            ' With only a [Folder2] section, the scan starting at Folder1 finds no folder.
            server.UseIni(Folder(2, "/891X", FtpServer.Temp()))
            ex = Await Assert.ThrowsAsync(Of ApplicationException)(Function() New FtpSyncAgent().SyncOnlyAsync())
            Assert.Equal("No Folder sections found in INI.", ex.Message)

            Dim winScp = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "WinSCP.com")
            ' WinSCP.com is moved aside rather than deleted and restored in Finally, so later
            ' tests still find it even if the assertion fails.
            File.Move(winScp, winScp & ".aside")
            Try
                ex = Await Assert.ThrowsAsync(Of ApplicationException)(Function() New FtpSyncAgent().SyncOnlyAsync())
                Assert.StartsWith("WinSCP.com not found", ex.Message)
            Finally
                File.Move(winScp & ".aside", winScp)
            End Try
        End Using
        ' Against this server, an INI without an FTP section fails to connect, while
        ' Password=not-the-shipped-one lets the sync succeed.
        Using server As New FtpServer("not-the-shipped-one")
            server.UseIni(Folder(1, "/891X", FtpServer.Temp()))
            Dim ex = Await Assert.ThrowsAsync(Of ApplicationException)(Function() New FtpSyncAgent().SyncOnlyAsync())
            Assert.StartsWith("WinSCP FTP connection failed.", ex.Message)
            server.AddFile("891X/a.txt")
            server.UseIni(Folder(1, "/891X", FtpServer.Temp()), $"[FTP]{vbLf}Host=localhost{vbLf}Port={server.Port}{vbLf}User=ftp_sync_user{vbLf}Password=not-the-shipped-one")
            Await New FtpSyncAgent().SyncOnlyAsync()
        End Using
    End Function

    <Fact>
    Public Async Function CancelStopsTheTransferAndTheSync() As Task
        Using server As New FtpServer()
            ' A sparse 800 MB file keeps the first transfer running long enough for the cancel to
            ' land mid-transfer.
            server.AddSparseFile("one/big.bin", 800L * 1024 * 1024)
            server.AddFile("two/x.txt")
            Dim second = FtpServer.Temp()
            server.UseIni(Folder(1, "/one", FtpServer.Temp()) & Folder(2, "/two", second))
            Dim agent As New FtpSyncAgent()
            Dim statuses As New List(Of String)
            AddHandler agent.ProgressChanged,
                Sub(sender, e)
                    ' The lock guards the list in case the event is raised from another thread.
                    SyncLock statuses
                        statuses.Add(e.Status)
                    End SyncLock
                    ' The sync cancels at the first transfer status and must then throw
                    ' OperationCanceledException.
                    If e.Status.StartsWith("Transferring") Then agent.CancelUpdate()
                End Sub
            Await Assert.ThrowsAsync(Of OperationCanceledException)(Function() agent.SyncOnlyAsync())
            Assert.Equal("Update cancelled.", statuses.Last())
            ' Cancelling also ends the WinSCP process, and Folder2 is never synced, so x.txt never
            ' arrives.
            Assert.False(WinScpRunning())
            Assert.False(File.Exists(Path.Combine(second, "x.txt")))
        End Using
    End Function

    <Fact>
    Public Async Function IniRulesPickTheFolders() As Task
        Using server As New FtpServer()
            server.AddFile("one/1.txt")
            server.AddFile("three/3.txt")
            ' The "L" subfolders do not exist beforehand, so Directory.Exists shows whether a
            ' folder was synced.
            Dim locals = Enumerable.Range(0, 5).Select(Function(i) Path.Combine(FtpServer.Temp(), "L")).ToArray()
            ' This INI checks the parser rules. Section and key names match in any case, and lines
            ' starting with ; or # are skipped. A blank local folder skips Folder2 without ending
            ' the scan, while Folder5 is never read because Folder4 is missing.
            server.UseIni("; [Folder1] comments are skipped" & vbLf &
                          "[folder1]" & vbLf & "# RemoteFolder=/wrong" & vbLf & "remotefolder=\one\" & vbLf & "LOCALFOLDER=" & locals(1) & vbLf &
                          Folder(2, "two", " ") & Folder(3, "three/", locals(3)) & Folder(5, "/one", locals(4)),
                          $"[ftp]{vbLf}; Host=wrong{vbLf}HOST=localhost{vbLf}port={server.Port}{vbLf}user=ftp_sync_user{vbLf}PASSWORD=<FTP_PASSWORD>")
            Await New FtpSyncAgent().SyncOnlyAsync()
            Assert.True(File.Exists(Path.Combine(locals(1), "1.txt")))
            Assert.True(File.Exists(Path.Combine(locals(3), "3.txt")))
            Assert.False(Directory.Exists(locals(4)))
            Dim log = AgentLog()
            ' Remote paths are normalized: "\one\" becomes "/one" and "three/" becomes "/three".
            Assert.Contains("REMOTE: /one" & Environment.NewLine, log)
            Assert.Contains("REMOTE: /three" & Environment.NewLine, log)
        End Using
    End Function

End Class
